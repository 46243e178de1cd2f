/*
 * Waits for the Obtavan process to exit, then copies every file from the per-user AppData
 * Alrevo\Update folder into the application's own directory, deleting each source file as it goes.
 * When the window loads, the update runs at once if the process is already gone; otherwise a
 * one-second timer polls for the process and hands the copy back to the UI thread once it has
 * exited. A clean copy relaunches Obtavan.exe and shuts this program down, while any copy failure
 * leaves a failure message on screen for the user to dismiss.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Runtime.CompilerServices;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using Microsoft.VisualBasic.CompilerServices;
using System.Xaml;
namespace Alrevo
{
    /// <summary>
    /// Interaction logic for frmUpdate.xaml
    /// </summary>
    [DesignerGenerated()]
    public partial class frmUpdate : System.Windows.Window, System.Windows.Markup.IComponentConnector
    {
        private string AppDataPath;
        private string AppUpdatePath;
        private string AppPath;
        private int TimerCounter;

        public frmUpdate() : 
                base()
        {
            this.Loaded += this.frmUpdate_Loaded;
            // Each path ends with a backslash, so later code can append a bare file name directly.
            AppDataPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\Alrevo\";
            AppUpdatePath = AppDataPath + @"Update\";
            AppPath = My.MyWpfExtension.Application.Info.DirectoryPath + @"\";
            // Assigning through the Timer1 property, not the field, is what attaches
            // Timer1_Elapsed.
            Timer1 = new System.Timers.Timer();
            InitializeComponent();
        }

        #region  Win Form Designer generated code 
        [AccessedThroughProperty("Timer1")]
        private System.Timers.Timer _Timer1;

        private System.Timers.Timer Timer1
        {
            get
            {
                return this._Timer1;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // A new delegate for the same instance method compares equal to the one added
                // earlier, so the removal below detaches the previous handler.
                ElapsedEventHandler handler = new ElapsedEventHandler(Timer1_Elapsed);
                if (this._Timer1 != null)
                {
                    this._Timer1.Elapsed -= handler;
                }
                this._Timer1 = value;
                if (this._Timer1 != null)
                {
                    this._Timer1.Elapsed += handler;
                }
            }
        }
        #endregion

        private void frmUpdate_Loaded(object sender, RoutedEventArgs e)
        {
            ProgressBar1.IsIndeterminate = true;
            // Polling is only needed when the target process is still open; otherwise the update
            // is applied immediately.
            if (AlrevoRuns())
            {
                TimerCounter = 0;
                Timer1.Interval = 1000.0;
                Timer1.Start();
            }
            else
            {
                ApplyUpdate();
            }
        }

        /// <summary>
        /// System.Timers.Timer raises Elapsed on a thread-pool thread, so every control change here
        /// goes through Dispatcher.Invoke.
        /// </summary>
        private void Timer1_Elapsed(object sender, ElapsedEventArgs e)
        {
            // Check if Alrevo is still running
            if (!AlrevoRuns())
            {
                // Alrevo no longer running
                Timer1.Stop();
                this.Dispatcher.Invoke(new Action(() =>
                {
                    ApplyUpdate();
                }));
            }
            else
            {
                // The counter advances only on ticks where the process is still running, so each
                // step is roughly one second of waiting.
                TimerCounter = checked(TimerCounter + 1);
            }
            // After 3 seconds
            if (TimerCounter == 3)
            {
                this.Dispatcher.Invoke(new Action(() =>
                {
                    lblProgress.Text = "Waiting for Diving Log to be closed...";
                    lblProgress.Visibility = Visibility.Visible;
                }));
            }
            // After 20 seconds, give up
            if (TimerCounter == 20)
            {
                this.Dispatcher.Invoke(new Action(() =>
                {
                    lblHeader.Text = "Update failed";
                    lblHeader.Foreground = System.Windows.Media.Brushes.Red;
                    ProgressBar1.Visibility = Visibility.Collapsed;
                    lblProgress.Text = "Diving Log could not be closed to apply the update.";
                    lblProgress.Visibility = Visibility.Visible;
                    btnCancel.Content = "OK";
                }));
            }
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            System.Windows.Application.Current.Shutdown();
        }

        private void lnkWebsite_MouseUp(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            System.Diagnostics.Process.Start("http://www.vendor.example/redirect.php?ID=111");
        }

        /// <summary>
        /// Copy update files into the Alrevo folder and restart Alrevo
        /// </summary>
        private void ApplyUpdate()
        {
            int failed;
            // Get all updated files and copy them to the Alrevo folder
            string[] UpdatedFiles = Directory.GetFiles(AppUpdatePath);
            failed = 0;
            foreach (string UpdatedFile in UpdatedFiles)
            {
                try
                {
                    // The third argument allows overwriting, so existing files in the application
                    // folder are replaced by their updated versions.
                    System.IO.File.Copy(UpdatedFile, AppPath + System.IO.Path.GetFileName(UpdatedFile), true);
                }
                catch (Exception ex)
                {
                    failed = checked(failed + 1);
                }
                    finally
                {
                    // The finally block deletes the source file even when its copy failed, so a
                    // failed file cannot be retried from this folder.
                    System.IO.File.Delete(UpdatedFile);
                }
            }
            // Update completed
            if (failed == 0)
            {
                lblHeader.Text = "Update completed";
                ProgressBar1.Visibility = Visibility.Collapsed;
                // Alrevo anstarten
                LaunchAlrevo();
                System.Windows.Application.Current.Shutdown();
            }
            // Update failed            
            else
            {
                lblHeader.Text = "Update failed";
                lblHeader.Foreground = System.Windows.Media.Brushes.Red;
                ProgressBar1.Visibility = Visibility.Collapsed;
                // For example, if 2 of 5 files throw on copy, failed is 2 and the label reads "2
                // file(s) could not be copied."
                lblProgress.Text = Conversions.ToString(failed) + " file(s) could not be copied." + Microsoft.VisualBasic.Constants.vbNewLine + "Please download and install the update manually.";
                lblProgress.Visibility = Visibility.Visible;
                lnkWebsite.Visibility = Visibility.Visible;
                btnCancel.Content = "OK";
            }
        }

        /// <summary>
        /// Launch Alrevo
        /// </summary>
        private void LaunchAlrevo()
        {
            var exeFile = AppPath + @"Obtavan.exe";
            // A missing executable is skipped silently, and any exception from Process.Start is
            // swallowed, so the shutdown that follows still happens.
            if (File.Exists(exeFile))
            {
                try
                {
                    Process.Start(exeFile);
                }
                catch (Exception ex)
                {
                }
            }
        }

        /// <summary>
        /// Returns true if Alrevo is still running
        /// </summary>
        private bool AlrevoRuns()
        {
            // GetProcessesByName matches the process name without the .exe extension and returns
            // an empty array when nothing matches.
            var prcList = Process.GetProcessesByName("Obtavan");
            return prcList.Length > 0;
        }
    }
}
