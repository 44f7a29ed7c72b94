/*
 * Stores the measurement a caller placed in InstantMeasurement into the FID service's current
 * scan. Before adding it, the job stamps it with the service's background offset, instant
 * exceedance level and site team, copies its reading, time, comment and background into its
 * Sample, and records the user's averaged-readings setting. A non-empty comment is also added to
 * the saved comment list.
 */
using Norlanor.Workflow.Jobs;
using System;
using System.Linq;

namespace SiteFID_Monitor
{
    public class SaveIntegratedInstantMeasurementJob : HeadlessJob
    {
        private Measurement m_instantMeasurement;
        public Measurement InstantMeasurement
        {
            get { return m_instantMeasurement; }
            set
            {
                m_instantMeasurement = value;
            }
        }
        public override void Start()
        {
            // With no measurement set, nothing is stored and the job still reports Done.
            if (m_instantMeasurement != null)
            {
                m_instantMeasurement.BackgroundOffsetPPM = FIDService.BackgroundOffsetPPM;
                m_instantMeasurement.ExceedancePPM = FIDService.InstantExceedancePPM;
                m_instantMeasurement.SiteTeam = FIDService.CurrentScan.SiteEventHeader.SiteTeam;

                m_instantMeasurement.Sample.SampleReading = m_instantMeasurement.PPM.ToString();
                m_instantMeasurement.Sample.CurrentReading = m_instantMeasurement.PPM.ToString();
                m_instantMeasurement.Sample.TimeStamp = m_instantMeasurement.TimeStamp;
                m_instantMeasurement.Sample.Comment = m_instantMeasurement.Comment;
                m_instantMeasurement.Sample.Background = m_instantMeasurement.BackgroundOffsetPPM;

                //IRI stuff
                m_instantMeasurement.UsedAveragedIntegratedReadings = UserSettingsService.Settings.Integrated_UseAveragedIntegratedReadings;

                FIDService.CurrentScan.AddInstantMeasurement(m_instantMeasurement);

                // Comment is read without a null check, so it must be a string, possibly empty.
                if (m_instantMeasurement.Comment.Length > 0)
                {
                    Comment comment = new Comment();
                    comment.Text = m_instantMeasurement.Comment;
                    // Contains depends on how Comment compares for equality; settings are saved
                    // only when a new comment is added.
                    if (!UserSettingsService.Settings.Comments.Contains(comment))
                    {
                        UserSettingsService.Settings.Comments.Add(comment);
                        UserSettingsService.Save();
                    }
                }
            }
            this.SetState("Done");
        }

    }
}
