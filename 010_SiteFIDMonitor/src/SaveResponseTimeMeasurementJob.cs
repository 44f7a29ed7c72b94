/*
 * Records the response time for the current calibration step. It picks ResponseTime1, 2 or 3 from
 * CalibrationSummary by CurrentMeasurementIndex, copies FIDService's ResponseTimeSeconds into it,
 * marks it complete with the current local time, and sets the job to Done.
 */
using Norlanor;
using Norlanor.Workflow.Jobs;
using Norlanor.Workflow;
using System;

namespace SiteFID_Monitor
{
    public class SaveResponseTimeMeasurementJob : HeadlessJob
    {
        private CalibrationSummary m_calibrationSummary;
        public CalibrationSummary CalibrationSummary
        {
            get
            {
                return m_calibrationSummary;
            }
            set
            {
                m_calibrationSummary = value;
            }
        }

        public override void Start()
        {
            ResponseTimeMeasurement responseTimeMeasurement = null;

            FIDService fc = null;
            fc = (FIDService)NorlanorCore.Instance.GetPlugIn("FIDService");
            // CalibrationSummary must be set before Start, and its index must be 1, 2 or 3. Any
            // other value leaves responseTimeMeasurement null for the assignments below.
            switch (m_calibrationSummary.CurrentMeasurementIndex)
            {
                case 1:
                    responseTimeMeasurement = m_calibrationSummary.ResponseTime1;
                    break;
                case 2:
                    responseTimeMeasurement = m_calibrationSummary.ResponseTime2;
                    break;
                case 3:
                    responseTimeMeasurement = m_calibrationSummary.ResponseTime3;
                    break;
            }

            
            responseTimeMeasurement.ActualTime = fc.ResponseTimeSeconds;
            responseTimeMeasurement.IsComplete = true;
            responseTimeMeasurement.ReadTime = DateTime.Now;            
  
            SetState("Done");
        }
    }
}
