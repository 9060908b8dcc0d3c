// Stand-in for the Windows Phone SDK: Application.LoadComponent, which reads a component's embedded .xaml into it.
using System.Windows.Markup;

namespace System.Windows
{
    public partial class Application
    {
        /// <summary>Builds the .xaml at "/Asm;component/Path.xaml" into the component (its x:Class instance).</summary>
        public static void LoadComponent(object component, Uri resourceLocator)
        {
            var xaml = XamlResources.Load(resourceLocator.OriginalString) ?? throw new XamlParseException("No .xaml at " + resourceLocator.OriginalString);
            Xaml.Load(component, xaml.Root);
        }
    }
}
