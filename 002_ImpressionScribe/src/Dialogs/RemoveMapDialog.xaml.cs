/*
 * A small confirmation window that sets DialogResult to true when Continue is clicked. The
 * location constructor sets Left and Top from the point given. PositionWindowOnScreen then
 * replaces them with the mouse position converted to WPF units, and moves the window back by its
 * own size on any axis where it would run past the working area of the screen under the mouse.
 */
using System;
using System.Windows.Forms;
using System.Windows;
using System.Windows.Controls;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Interaction logic for RemoveMapDialog.xaml
    /// </summary>
    public partial class RemoveMapDialog : System.Windows.Window
    {
        public RemoveMapDialog()
        {
            WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
            Owner = System.Windows.Application.Current.MainWindow;

            this.InitializeComponent();
        }

        public RemoveMapDialog(System.Windows.Point location, bool AlignToTop = true)
        {
            InitializeComponent();
            DataContext = this;
            this.Left = location.X;
            // With AlignToTop false the window's bottom edge sits on the point instead of its top
            // edge.
            this.Top = AlignToTop ? location.Y : location.Y - this.Height;
            PositionWindowOnScreen();
        }

        private void OnContinueClick(object sender, System.Windows.RoutedEventArgs e)
        {
            try
            {
                this.DialogResult = true;
            }
            catch (Exception ex)
            {
                System.Windows.MessageBox.Show(ex.Message, " Error");
            }
            this.Close();

        }





        /// <summary>
        /// Make sures the the window is positioned on screen along with its contents
        /// </summary>
        private void PositionWindowOnScreen()
        {
            System.Windows.Forms.Screen curScreen = System.Windows.Forms.Screen.FromPoint(System.Windows.Forms.Control.MousePosition);

            double scaleX, scaleY;
            using (System.Drawing.Graphics g = System.Drawing.Graphics.FromHwnd(IntPtr.Zero))
            {
                // Screen and mouse coordinates are in device pixels and WPF uses 96-per-inch
                // units, e.g. at 144 DPI the scale is 0.667, so a working area 1920 pixels wide
                // becomes 1280 units.
                scaleX = 96.0 / g.DpiX;
                scaleY = 96.0 / g.DpiY;
            }
            double areaX = curScreen.WorkingArea.X * scaleX;
            double areaY = curScreen.WorkingArea.Y * scaleY;
            double areaWidth = curScreen.WorkingArea.Width * scaleX;
            double areaHeight = curScreen.WorkingArea.Height * scaleY;

            double left = System.Windows.Forms.Control.MousePosition.X * scaleX;
            double top = System.Windows.Forms.Control.MousePosition.Y * scaleY;

            // The window is flipped to the left of the cursor only when it would overflow on the
            // right and there is room on the left, e.g. area 0–1280, width 300, cursor at 1100:
            // 1400 > 1280 and 800 > 0, so left becomes 800.
            if (left + this.Width > areaWidth + areaX)
            {
                if (left - areaX - this.Width > 0)
                    left = left - this.Width;
            }

            if (top + this.Height > areaHeight + areaY)
            {
                if (top - areaY - this.Height > 0)
                    top = top - this.Height;
            }

            // Manual placement makes WPF keep the Left and Top set here instead of centring the
            // window.
            WindowStartupLocation = System.Windows.WindowStartupLocation.Manual;
            this.Left = left;
            this.Top = top;
        }




    }

}
