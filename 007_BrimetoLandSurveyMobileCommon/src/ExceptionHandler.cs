/*
 * Reports a fatal exception stored beforehand in the exception property. It writes a crash entry,
 * then logs that entry's reference, the message and the stack trace. Finally it shows a closing
 * notice titled with appName.
 */
namespace Brimeto.LandSurveyMobile.Common
{
  using System;
  using System.Windows.Forms;

  public static class ExceptionHandler
  {
    public static string appName = "Unknown";

    private static string _lastBrimetoModule = string.Empty;
    private static Exception _exception;

    public static Exception exception
    {
      get { return _exception; }
      set { _exception = value; }
    }

    public static void ExitMessage()
    {
      try
      {
        string reference = LogCentral.Entry(appName, "Crash", exception.GetType().ToString());
        LoggingClient.Log(Severity.Error, reference);
        LoggingClient.Log(Severity.Error, exception.Message);
        LoggingClient.Log(Severity.Error, exception.StackTrace);
        MessageBox.Show("A software problem has occurred and the program will now close.", appName);
      }
      catch (Exception except)
      {
        LoggingClient.Log(Severity.Error, except.Message);
      }
    }
  }
}
