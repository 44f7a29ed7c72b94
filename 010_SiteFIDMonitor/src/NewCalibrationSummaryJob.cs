/*
 * Supplies a new CalibrationSummary each time the job starts, then reports Done.
 */
using Norlanor.Workflow;
using Norlanor.Workflow.Jobs;

namespace SiteFID_Monitor
{
    public class NewCalibrationSummaryJob : HeadlessJob
    {
        private CalibrationSummary m_calibrationSummary;

        public CalibrationSummary CalibrationSummary
        {
            get { return m_calibrationSummary; }
        }

        public override void Start()
        {
            // This replaces any summary from an earlier run, and the getter returns null before
            // Start.
            m_calibrationSummary = new CalibrationSummary();
            SetState("Done");

        }
    }
}
