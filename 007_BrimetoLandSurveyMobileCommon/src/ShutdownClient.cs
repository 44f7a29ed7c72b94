using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// Class to encapsulate a client capable of receiving shutdown notifications from the LandSurveyLocalService.
    /// </summary>
    /// <example>
    ///     ShutdownClient.AddShutHandler(this);
    /// </example>
    public static class ShutdownClient
    {
        public delegate void ShutdownHandler(ShutdownEventArgs args);
        static ShutdownHandler shutdownHandler;

        public static event ShutdownHandler Shutdown
        {
            // Synchronized on a static accessor locks the type, so concurrent adds and removes
            // cannot lose a subscriber.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add { shutdownHandler += value; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove { shutdownHandler -= value; }
        }

        /// <summary>
        /// Call this function to receive notification of application shutting down. 
        /// </summary>
        /// <param name="form">Top-level form </param>
        public static void AddShutHandler(Form form)
        {
            // Every call also attaches another pair of Load and Closed handlers. The Contains
            // checks keep each form in the list only once.
            if (!forms.Contains(form))
                forms.Add(form);

            form.Load += new EventHandler(form_Load);
            form.Closed += new EventHandler(form_Closed);

        }

        public delegate void ShutdownFormHandler();

        /// <summary>
        /// This instance stays alive for the process and only receives notifications. The request
        /// methods below build their own queries.
        /// </summary>
        private static SurveyLocalServiceQuery shutQuery = new SurveyLocalServiceQuery("Shutdown");
        private static List<Form> forms = new List<Form>();

        static ShutdownClient()
        {
            shutQuery.SetNotificationHandler(new SurveyLocalServiceQuery.NotificationHandler(shutQuery_Notification));
        }

        /// <summary>
        /// Load re-adds the form, so one shown again after closing is tracked again.
        /// </summary>
        private static void form_Load(object sender, EventArgs e)
        {
            Form form = (Form)sender;
            if (!forms.Contains(form))
                forms.Add(form);
        }

        /// <summary>
        /// A closed form is dropped so a later shutdown does not try to close it.
        /// </summary>
        private static void form_Closed(object sender, EventArgs e)
        {
            Form form = (Form)sender;
            if (forms.Contains(form))
                forms.Remove(form);
        }

        /// <summary>
        /// This request is being serviced by the LandSurveyLocalService.
        /// This server-side request causes all applications to be shut down gracefully.
        /// </summary>
        public static void ShutdownAllApplications()
        {
            SurveyLocalServiceQuery nonApp = new SurveyLocalServiceQuery("Shutdown");
            nonApp["What"] = "All";
            nonApp.RunQuery();
        }

        /// <summary>
        /// This request is being serviced by the LandSurveyLocalService.
        /// This function can be used to shutdown applications and then reset the device
        /// </summary>
        public static void ShutdownAllApplicationsAndReset()
        {
            SurveyLocalServiceQuery nonApp = new SurveyLocalServiceQuery("Shutdown");
            nonApp["What"] = "All";
            nonApp["Reset"] = "True";
            nonApp.RunQuery();
        }

        /// <summary>
        /// Possible change to the language.  This shutdowns all open applications and sets the language
        /// Note:  This request is being serviced in the context of the LandSurveyLocalService.
        /// </summary>
        /// <param name="oldLanguage">Old Language</param>
        /// <param name="newLanguage">New Language</param>
        public static void SetCurrentLanguageAndHandleReset(string oldLanguage, string newLanguage)
        {
            SurveyLocalServiceQuery nonApp = new SurveyLocalServiceQuery("Shutdown");
            nonApp["What"] = "ChangeLanguage";
            nonApp["From"] = oldLanguage;
            nonApp["To"] = newLanguage;
            nonApp.RunQuery();
        }

        /// <summary>
        /// A count of zero or less does nothing. All subscribers share one args object, so the last
        /// value of Cancel decides, and true skips closing every form.
        /// </summary>
        private static void shutQuery_Notification(string service, int notificationCount)
        {
            if (0 < notificationCount)
            {
                if(shutdownHandler!=null)
                {
                    ShutdownEventArgs args = new ShutdownEventArgs();
                    shutdownHandler(args);
                    if (args.Cancel)
                    {   
                        return;
                    }
                }

                // order is important because some forms will subscribe to this event and they are being closed by other forms
                List<Form> tmpFormsList = new List<Form>(forms);
                // Working on a copy means Closed handlers changing the list do not disturb the
                // loop. Reversing closes the most recently added forms first.
                tmpFormsList.Reverse();

                foreach (Form form in tmpFormsList)
                {
                    try
                    {
                        // BeginInvoke posts Close to the form's own thread and does not wait. A
                        // form that throws, such as one already disposed, is skipped so the rest
                        // are still closed.
                        form.BeginInvoke(new ShutdownFormHandler(form.Close));
                    }
                    catch (Exception)
                    {
                        
                    }
                }
            }
        }

        /// <summary>
        /// Returns the current state of shutdown.
        /// This function is a synchronous call.  There may be more delay than normal in getting the results 
        /// </summary>
        public static bool IsShuttingDown
        {
            get
            {
                // This blocks until the service answers. Any Result other than exactly "True",
                // including a missing one, reads as false.
                SurveyLocalServiceQuery curQuery = new SurveyLocalServiceQuery("Shutdown");
                curQuery["What"] = "IsShutdownInProgress";
                curQuery.RunQuery();
                return curQuery["Result"] == "True";
            }
        }
    }

    public class ShutdownEventArgs
    {
        public bool Cancel = false;
    }
}
