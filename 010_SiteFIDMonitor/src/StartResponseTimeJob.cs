/*
 * Starts one response-time trial of a calibration. It records the instrument's current PPM as the
 * trial's starting point, asks FIDService to time the response toward the summary's target PPM,
 * and ends "Done".
 */
using Norlanor.Workflow.Jobs;
using Norlanor.Workflow;
using Norlanor;

namespace SiteFID_Monitor
{
    public class StartResponseTimeJob : HeadlessJob
    {
        private CalibrationSummary m_calibrationSummary;
        public CalibrationSummary CalibrationSummary
        {
            get { return m_calibrationSummary; }
            set { m_calibrationSummary = value; }
        }

        public override void Start()
        {
            // this commences the instrument recording response time
            ResponseTimeMeasurement rt_ptr = null;
            FIDService fs = null;
            fs = (FIDService)NorlanorCore.Instance.GetPlugIn(@"FIDService");

            // CurrentMeasurementIndex must be 1, 2 or 3. The target passed below is -1 until all
            // three precision readings are complete.
            switch (m_calibrationSummary.CurrentMeasurementIndex)
            {
                case 1:
                    rt_ptr = m_calibrationSummary.ResponseTime1;
                    break;
                case 2:
                    rt_ptr = m_calibrationSummary.ResponseTime2;
                    break;
                case 3:
                    rt_ptr = m_calibrationSummary.ResponseTime3;
                    break;
            }
            rt_ptr.StartingPPM = fs.CurrentReading.PPM;

            fs.StartResponseTime(m_calibrationSummary.TargetResponseTimePPM);
            SetState("Done");
        }
    }
}
