/*
 * Shows a small modal prompt with an instruction line and one text box, and hands the typed text
 * back through Entry. One constructor centers the window over a given owner or the main window.
 * The other places it at a screen point and then moves it next to the mouse cursor, inside the
 * working area of the screen under the cursor.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// General-purpose dialog box for querying the user for one piece of input.
    /// Also, a good point to start if you have to make another dialog box
    /// </summary>
    public partial class SingleFieldDialog : Window
    {
        /// <summary>
        /// Default constructor.
        /// </summary>
        /// <param name="myOwner"></param>
        public SingleFieldDialog(string title = "", string instructions="", string inputDefault="", System.Windows.Window myOwner = null)
        {
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            // Without an owner argument, the main window is used so that CenterOwner has something
            // to center on.
            if (myOwner != null)
            {
                this.Owner = myOwner;
            }
            else
            {
                Owner = Application.Current.MainWindow;
            }
            InitializeComponent();
            this.DataContext = this;
            this.Title = title;
            txtInstructions.Text = instructions;
            DialogInput.Text = inputDefault;
        }

        public SingleFieldDialog(string title, string instructions, string inputDefault, System.Windows.Point location, bool AlignToTop = true)
        {
            InitializeComponent();
            this.DataContext = this;
            Left = location.X;
            // With AlignToTop false, the bottom edge sits at location.Y, using the Height set by
            // InitializeComponent.
            Top = AlignToTop ? location.Y : location.Y - Height;
            this.Title = title;
            txtInstructions.Text = instructions;
            DialogInput.Text = inputDefault;
            // This call replaces Left and Top with a position taken from the mouse cursor.
            PositionWindowOnScreen();
        }

        /// <summary>
        /// Returns the text from the text box.
        /// </summary>
        public string Entry
        {
            get
            {
                return DialogInput.Text;
            }
        }

        #region Event Handlers

        /// <summary>
        /// Text in the box gives a true result and an empty box gives false; either one closes a
        /// modal dialog. Entry returns the text whatever the result.
        /// </summary>
        private void OnOkClick(object sender, System.Windows.RoutedEventArgs e)
        {
            if (DialogInput.Text != "")
            {
                try
                {
                    this.DialogResult = true;
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, " Error");
                }
            }
            else
            {
                try
                {
                    this.DialogResult = false;
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, " Error");
                }
            }
        }

        #endregion

        private void OnWindowContentRendered(object sender, EventArgs e)
        {
            // Selecting before focusing means typing replaces the default input.
            DialogInput.SelectAll();
            DialogInput.Focus();
        }

        /// <summary>
        /// At 144 DPI the scale is 96/144, so a cursor at 1800 screen pixels becomes 1200 WPF
        /// units.
        /// </summary>
        private void PositionWindowOnScreen()
        {
            // Mouse coordinates and the working area are in screen pixels, so they are scaled to
            // WPF units before the fit test.
            System.Windows.Forms.Screen currentScreen = System.Windows.Forms.Screen.FromPoint(System.Windows.Forms.Control.MousePosition);
            double scaleX, scaleY;
            using (System.Drawing.Graphics g = System.Drawing.Graphics.FromHwnd(IntPtr.Zero))
            {
                scaleX = 96.0 / g.DpiX;
                scaleY = 96.0 / g.DpiY;
            }
            System.Drawing.Rectangle area = currentScreen.WorkingArea;
            double xTemp = System.Windows.Forms.Control.MousePosition.X * scaleX;
            double yTemp = System.Windows.Forms.Control.MousePosition.Y * scaleY;

            if (xTemp + Width > (area.Width + area.X) * scaleX) 
            {
                // The window moves to the left of the cursor only when it fits there. For example,
                // with a working area 1920 pixels wide at 96 DPI, a Width of 300 and the cursor at
                // X 1800, it overflows, and since 1800 - 300 > 0 it moves to X 1500.
                if (xTemp - area.X * scaleX - Width > 0) xTemp -= Width;
            }
            if (yTemp + Height > (area.Height + area.Y) * scaleY)
            {
                if (yTemp - area.Y * scaleY - Height > 0) yTemp -= Height;
            }

            // Manual makes WPF use Left and Top instead of centering.
            WindowStartupLocation = WindowStartupLocation.Manual;

            
            Left = xTemp;
            Top = yTemp;
            

        }
    }
}
