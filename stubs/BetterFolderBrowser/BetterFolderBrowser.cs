// Stand-in for BetterFolderBrowser (WK.Libraries.BetterFolderBrowserNS): the folder picker, here on
// the Windows Forms FolderBrowserDialog.
using System.Windows.Forms;

namespace WK.Libraries.BetterFolderBrowserNS
{
    public class BetterFolderBrowser
    {
        public string Title { get; set; }

        /// <summary>The folder the dialog starts in.</summary>
        public string RootFolder { get; set; }

        public string SelectedFolder { get; private set; }

        public DialogResult ShowDialog()
        {
            using (var dialog = new FolderBrowserDialog { Description = Title, UseDescriptionForTitle = true, SelectedPath = RootFolder ?? string.Empty })
            {
                DialogResult result = dialog.ShowDialog();
                if (result == DialogResult.OK)
                    SelectedFolder = dialog.SelectedPath;
                return result;
            }
        }
    }
}
