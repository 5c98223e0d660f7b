/*
 * Window that shows request content in a rich text box. OK closes it, and Copy puts the whole
 * document's plain text, trimmed of leading and trailing whitespace, on the clipboard.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace cyrevan.UIAStudio.License
{
    /// <summary>
    /// Interaction logic for RequestContent.xaml
    /// </summary>
    public partial class RequestContent : Window
    {
        public RequestContent()
        {
            InitializeComponent();
        }

        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }


        private void btnCopy_Click(object sender, RoutedEventArgs e)
        {
            TextRange range = new TextRange(txtContent.Document.ContentStart, txtContent.Document.ContentEnd);
            string content = range.Text.Trim();
            Clipboard.SetText(content);
        }
    }
}
