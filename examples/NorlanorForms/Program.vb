Imports System.IO

''' <summary>
''' Starts the Norlanor core the way the program does and runs a main workflow whose one screen
''' is built from the blueprint named on the command line (a file in blueprints\W240_H320).
''' </summary>
Module Program
    ''' <summary>
    ''' String.Format replaces {0} with the escaped blueprint name, so any literal brace added here
    ''' must be doubled. Step 1 loops to itself on Next and sends each other state to a job step.
    ''' Each job step except Exit returns to step 1 on Done, and the wait step also returns on
    ''' Cancel. Steps 5 to 7 reuse RaiseAlertJob with a Kind setting. Step 2 has no setting, so its
    ''' Kind stays Interrupt.
    ''' </summary>
    Private Const MAIN_WORKFLOW As String =
        "<Workflow StartStepID='1'><Steps>" &
        "<Job ID='1' Name='Screen' AssemblyName='NorlanorFormsExample.exe' ClassName='NorlanorFormsExample.ExampleScreen'>" &
        "<States><State Name='Next' NextStepID='1'/><State Name='Alert' NextStepID='2'/><State Name='Wait' NextStepID='3'/><State Name='Exit' NextStepID='4'/>" &
        "<State Name='Passive' NextStepID='5'/><State Name='Audible' NextStepID='6'/><State Name='Repeat' NextStepID='7'/><State Name='Clear' NextStepID='8'/></States>" &
        "<Settings><Setting Name='FormBlueprintFile' Type='System.String' Value='{0}'/></Settings></Job>" &
        "<Job ID='2' Name='RaiseAlert' AssemblyName='NorlanorFormsExample.exe' ClassName='NorlanorFormsExample.RaiseAlertJob'>" &
        "<States><State Name='Done' NextStepID='1'/></States></Job>" &
        "<Job ID='3' Name='Wait' AssemblyName='NorlanorFormsExample.exe' ClassName='NorlanorFormsExample.ExampleWaitScreen'>" &
        "<States><State Name='Done' NextStepID='1'/><State Name='Cancel' NextStepID='1'/></States>" &
        "<Settings><Setting Name='FormBlueprintFile' Type='System.String' Value='waitscreen.fbp'/></Settings></Job>" &
        "<Job ID='4' Name='Exit' AssemblyName='NorlanorFormsExample.exe' ClassName='NorlanorFormsExample.ExitJob'><States><State Name='Done'/></States></Job>" &
        "<Job ID='5' Name='Passive' AssemblyName='NorlanorFormsExample.exe' ClassName='NorlanorFormsExample.RaiseAlertJob'>" &
        "<States><State Name='Done' NextStepID='1'/></States><Settings><Setting Name='Kind' Type='System.String' Value='Passive'/></Settings></Job>" &
        "<Job ID='6' Name='Audible' AssemblyName='NorlanorFormsExample.exe' ClassName='NorlanorFormsExample.RaiseAlertJob'>" &
        "<States><State Name='Done' NextStepID='1'/></States><Settings><Setting Name='Kind' Type='System.String' Value='Audible'/></Settings></Job>" &
        "<Job ID='7' Name='Repeat' AssemblyName='NorlanorFormsExample.exe' ClassName='NorlanorFormsExample.RaiseAlertJob'>" &
        "<States><State Name='Done' NextStepID='1'/></States><Settings><Setting Name='Kind' Type='System.String' Value='Repeat'/></Settings></Job>" &
        "<Job ID='8' Name='ClearAlerts' AssemblyName='NorlanorFormsExample.exe' ClassName='NorlanorFormsExample.ClearAlertsJob'>" &
        "<States><State Name='Done' NextStepID='1'/></States></Job>" &
        "</Steps></Workflow>"

    <STAThread()>
    Sub Main(ByVal args() As String)
        ' Anything other than exactly one argument ends the run with exit code 2, before any file
        ' is written.
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: NorlanorFormsExample.exe <blueprint file in blueprints/W240_H320>")
            Environment.Exit(2)
        End If
        ' This overwrites workflows\main.xml beside the executable on every run, before the core
        ' starts. WriteAllText does not create the workflows folder, so it must already exist.
        ' SecurityElement.Escape turns apostrophes, quotes, ampersands and angle brackets into
        ' entities, so the name cannot break the single-quoted Value attribute.
        File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "workflows", "main.xml"),
                          String.Format(MAIN_WORKFLOW, Security.SecurityElement.Escape(args(0))))
        NorlanorCore.Instance.StartApplication()
    End Sub
End Module
