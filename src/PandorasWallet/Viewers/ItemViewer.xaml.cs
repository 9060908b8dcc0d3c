/*
 * Shows a secure item as one FieldView per field, built from the control's DataContext.
 */
using PandorasWallet.Security;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;

namespace PandorasWallet.Viewers
{
    public partial class ItemViewer : UserControl
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ItemViewer"/> class.
        /// </summary>
        public ItemViewer()
        {
            InitializeComponent();
        }

        /// <summary>
        /// DataContext must already hold a SecureItem. The list is cleared first, so calling this
        /// again rebuilds the views instead of appending duplicates.
        /// </summary>
        public void ParseFields()
        {
            FieldsList.Children.Clear();

            SecureItem item = (SecureItem)DataContext;

            foreach (var field in item.Fields)
            {
                FieldsList.Children.Add(new FieldView() { DataContext = field });
            }
        }
    }
}
