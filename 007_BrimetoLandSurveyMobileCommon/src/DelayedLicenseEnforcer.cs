using System;
using System.Windows.Forms;
using System.Threading;
using System.ComponentModel;

namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// Used to enforce licensing policy. Some applications need to be able to run
    /// in demo mode, so they bypass the normal login check that other applications
    /// use. We still need to enforce license policy for these exceptions, so we use
    /// this class to allow them to check license status later. Once logged on, they
    /// implement this class to close the main form if needed. We give them 30 seconds
    /// to show dialogs before the form is forced to close.
    /// </summary>
    public class DelayedLicenseEnforcer
    {
        /// <summary>
        /// The main form of the application.
        /// </summary>
        private Form theMainForm;
        /// <summary>
        /// The backup timer that forces the form to close.
        /// </summary>
        private System.Threading.Timer theTimer;
        /// <summary>
        /// The GUID of the application for which we are checking license status.
        /// </summary>
        private string theGuid;
        /// <summary>
        /// Last system time that is allowed as per the current policy.
        /// </summary>
        private DateTime theUtcEntitlementDate;
        /// <summary>
        /// Create a new DelayedLicenseEnforcer
        /// </summary>
        /// <param name="guid">The GUID of the application to check status of.</param>
        /// <param name="mainForm">The main form of the application. We attach event
        /// handlers to this form.</param>
        public DelayedLicenseEnforcer(string guid, Form mainForm)
            : this(guid, mainForm, DateTime.MinValue)
       {
       }

        /// <summary>
        /// Create a new DelayedLicenseEnforcer.
        /// </summary>
        /// <param name="guid">The GUID of the application to check status of.</param>
        /// <param name="mainForm">The main form of the application. We attach event
        /// handlers to this form.</param>
        /// <param name="appUtcEntitlementDate">The latest date as per application entitlement.</param>
        public DelayedLicenseEnforcer(string guid, Form mainForm, DateTime appUtcEntitlementDate)
        {
            // Both are required because the GUID drives the licence query and the form is where
            // the close happens.
            if (mainForm == null || string.IsNullOrEmpty(guid))
            {
                throw new ApplicationException("Invalid arguments");
            }

            theTimer = null;
            theGuid = guid;
            theMainForm = mainForm;
            // SpecifyKind only relabels the value as UTC without converting it, so callers must
            // already pass a UTC date. MinValue stays MinValue and still skips the date check.
            theUtcEntitlementDate = DateTime.SpecifyKind(appUtcEntitlementDate, DateTimeKind.Utc);
			
			// The check starts on Load, not in the constructor, so the form exists and has a
			// handle before Invoke is needed.
			theMainForm.Load += OnLoad;
			theMainForm.Closing += OnClose;
		}

        /// <summary>
        /// Starts checking as soon as the form loads.
        /// </summary>
        private void OnLoad(object sender, EventArgs e)
        {
            // The service queries are blocking, so they run off the GUI thread to keep the form
            // responsive while loading.
            ThreadPool.QueueUserWorkItem(CheckLicense);
        }

        /// <summary>
        /// Checks to see if the application is licensed and shows the error and closes.
        /// </summary>
        /// <param name="stateInfo">Unused. On thread pool thread.</param>
        void CheckLicense(object stateInfo)
        {
            try
            {
                string errorMessage = string.Empty;
                // Because of "&&", the date check runs only when the licence is valid, and its
                // message then replaces the first one. Otherwise the first message is kept.
                bool licenseValid = SubscriptionServiceClient.IsBestLicenseValid(theGuid, out errorMessage) &&
                           SubscriptionServiceClient.IsEntitlementDateValid(theUtcEntitlementDate, out errorMessage);

                if (!licenseValid)
                {
                    string errorTitle = TranslationManagerBase.ApplicationTranslationManager.Error;
                   
                    //Log to running logger if there is one
                    LoggingClient.Log(Severity.Error, errorMessage);

                    //Start a backup timer to force close the application in case anyone
                    //else is preventing the form from closing. It is intended that event
                    //handlers cancel form close. If so, we need to defeat them and force it.
                    theTimer = new System.Threading.Timer(ForceClose, null, 30000, -1);
                    
                    //Show the error and close the app when the user presses OK
                    ThreadPool.QueueUserWorkItem(delegate(object o) {
                        try
                        {
                            MessageBox.Show(errorMessage, errorTitle);
                        }
                        catch (Exception)
                        { }
                        finally
                        {
                            // The form closes whether the user presses OK or MessageBox throws.
                            ForceClose(null);
                        }
                    });
                }
            }
            catch (Exception ex)
            {
                LoggingClient.Log(Severity.Error, ex.Message);
            }
        }

        /// <summary>
        /// Handles form close and stops listening.
        /// </summary>
        private void OnClose(object sender, CancelEventArgs e)
        {
            // Unhooking here stops a later Load from starting another check. Clearing theMainForm
            // makes a pending ForceClose do nothing.
            FinishedWithTimer();
			theMainForm.Load -= OnLoad;
			theMainForm.Closing -= OnClose;
			theMainForm = null;
            // This overrides a Cancel set by handlers that ran earlier, so the form closes.
            // Handlers added after this one can still cancel.
            e.Cancel = false;
        }

        /// <summary>
        /// Closes the form with a fail-safe timer.
        /// </summary>
        /// <param name="state">Unused. Called on thread pool thread.</param>
        void ForceClose(object state)
        {
            // This may run from both the timer and the message-box thread. The second call finds
            // the timer already null or the form gone.
            FinishedWithTimer();
            CloseForm();
        }

        /// <summary>
        /// Stops the timer
        /// </summary>
        private void FinishedWithTimer()
        {
            if (theTimer != null)
            {
                theTimer.Change(Timeout.Infinite, Timeout.Infinite);
                theTimer.Dispose();
                theTimer = null;
            }
        }

        delegate void FormCloseDelegate();

        /// <summary>
        /// Closes the form on the GUI thread.
        /// </summary>
        private void CloseForm()
        {
            if (theMainForm != null && !theMainForm.IsDisposed)
            {
                try
                {
                    // Invoke marshals Close onto the GUI thread, because this method is called
                    // from pool threads. Form disposal between the check and the call is caught as
                    // ObjectDisposedException.
                    theMainForm.Invoke(new FormCloseDelegate(theMainForm.Close));
                }
                catch (ObjectDisposedException)
                { }
            }
        }

    }
}
