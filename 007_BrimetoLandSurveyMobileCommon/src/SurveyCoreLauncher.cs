using System;
using System.Diagnostics;

namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// Starts an application that runs inside the survey core (survey.exe): the core is started
    /// with the application's id and its arguments.
    /// </summary>
    public class SurveyCoreLauncher
    {
        private readonly Guid _applicationId;
        private readonly string _arguments;

        public SurveyCoreLauncher(Guid applicationId, string arguments)
        {
            _applicationId = applicationId;
            _arguments = arguments;
        }

        public void Launch(bool loggedIn)
        {
            ProcessStartInfo start = new ProcessStartInfo(GeneralSurveyPaths.CoreExeProgramPath,
                _applicationId.ToString("B") + (string.IsNullOrEmpty(_arguments) ? string.Empty : " " + _arguments));
            start.UseShellExecute = false;
            Process.Start(start);
        }
    }
}
