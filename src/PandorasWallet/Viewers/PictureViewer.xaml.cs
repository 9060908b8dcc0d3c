using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;

namespace PandorasWallet.Viewers
{
    /// <summary>
    /// Represents the component that shows an <see cref="ImageSource"/> in the screen.
    /// </summary>
    public partial class PictureViewer : UserControl
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PictureViewer"/> class.
        /// </summary>
        public PictureViewer()
        {
            InitializeComponent();
        }
    }
}
