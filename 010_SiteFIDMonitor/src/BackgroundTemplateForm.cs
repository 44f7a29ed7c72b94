/*
 * Base screen that pairs a 200 ms UI timer with a single background worker thread for each
 * activation. Activation marks the form as working, enables the timer and starts DoWork if no
 * thread reference is held. Deactivation stops the timer, resets the frame counter and raises the
 * cancel flag that DoWork polls once a second. Each tick picks an animation frame number from the
 * position service's correction-stream state, signal level and float/fixed state, then repaints
 * the header panel. Once DoWork sees the flag it clears the working flag, and the next tick sets
 * the frame to 0 and turns the timer off.
 */
using System;
using System.Windows.Forms;
using Norlanor;
using Norlanor.Forms;

namespace SiteFID_Monitor
{
    /// <summary>
    /// Inherited forms by default have a timer object, an integer for animation sequence and a background thread object...
    /// </summary>
    public class BackgroundTemplateForm : NorlanorScreen
    {
        /// <summary>
        /// Holds license details for derived screens; nothing in this class reads or writes it.
        /// </summary>
        public LicenseData TempLicenseData
        {
            get;
            set;
        }

        public BackgroundTemplateForm(string BlueprintFilePath)
            : base(BlueprintFilePath)
        {
            // Assigning through the m_AnimationTimer property wires up the Tick handler. The 200
            // ms interval gives five frame advances per second and can be changed through
            // AnimationInterval.
            m_AnimationTimer = new Timer();
            m_AnimationTimer.Interval = 200;
            // Stored only for the AnimationLength property; the tick handler uses its own fixed
            // three-frame ranges.
            m_animationLength = 3;
        }

        protected override void InitializeData()
        {
            base.InitializeData();

            // Extended attributes
            m_header = (UIPanel)this.GetExtendedAttribute("dp_Header");
            // Both panels come from the blueprint's extended attributes. The tick handler calls
            // Refresh on m_header, so the header must resolve to a UIPanel before the timer first
            // fires.
            m_body = (UIPanel)this.GetExtendedAttribute("dp_Body");
        }

        #region Events

        private Timer WithEventsField_m_AnimationTimer;
        /// <summary>
        /// The setter moves the Tick subscription from the old timer to the new one, so replacing
        /// the timer never leaves a stale or doubled handler.
        /// </summary>
        private Timer m_AnimationTimer
        {
            get { return WithEventsField_m_AnimationTimer; }
            set
            {
                if (WithEventsField_m_AnimationTimer != null)
                {
                    WithEventsField_m_AnimationTimer.Tick -= m_AnimationTimer_Tick;
                }
                WithEventsField_m_AnimationTimer = value;
                if (WithEventsField_m_AnimationTimer != null)
                {
                    WithEventsField_m_AnimationTimer.Tick += m_AnimationTimer_Tick;
                }
            }
        }

        #endregion

        protected override void OnActivated(System.EventArgs e)
        {
            base.OnActivated(e);


            // Raised before the worker starts so that a tick running first does not see m_working
            // false and stop the timer.
            m_working = true;

            m_AnimationTimer.Enabled = true;

            if (m_workThread == null)
            {
                // Must be cleared before Start; otherwise the new DoWork loop would exit at once
                // on the flag left by the last deactivation.
                m_cancel = false;
                m_workThread = new System.Threading.Thread(this.DoWork);
                // A background thread does not keep the process running once the foreground
                // threads end. The thread name includes the derived type's full name.
                m_workThread.IsBackground = true;
                m_workThread.Name = this.GetType().FullName + "_DoWork";
                m_workThread.Start();
            }
        }

        /// <summary>
        /// Sets Cancel so DoWork leaves its loop, then releases the reference; the next
        /// activation starts a new work thread.
        /// </summary>
        protected override void OnDeactivate(System.EventArgs e)
        {
            base.OnDeactivate(e);

            m_AnimationTimer.Enabled = false;

            // Resetting here makes the next activation start from the idle frame, because
            // OnActivated does not reset the counter.
            m_animationSequence = 0;

            m_cancel = true;
            m_workThread = null;

            GC.Collect();
        }



        private UIPanel m_body;
        private UIPanel m_header;

        /// <summary>
        /// Runs on the UI thread for every timer tick. Signal levels 0 to 4 cycle through frames
        /// 1–3, 4–6, 7–9, 10–12 and 13–15. A float or fixed solution pins those levels to 21–25.
        /// Level -1 or any unknown level gives -1. Example for level 2 without float/fixed: with
        /// the counter at 9, the increment gives 10, which is outside 7–9 and resets to 7, so the
        /// frames run 7, 8, 9, 7, and so on.
        /// </summary>
        private void m_AnimationTimer_Tick(object sender, EventArgs e)
        {
            // Without a correction stream the frame is 0 and the handler returns before the
            // working check and the header refresh, so the timer stays enabled.
            if (PositionService.StreamingCorrections == false)
            {
                m_animationSequence = 0;
                return;
            }

            // The increment advances the cycle. When the counter arrives from another level's
            // range or from 21–25, the range check snaps it to the first frame of the current
            // level.
            m_animationSequence += 1;

            switch (PositionService.GPSSignal)
            {
                case -1:
                    m_animationSequence = -1;
                    break;
                case 0:
                    if (PositionService.IsFloatingOrFixed)
                    {
                        m_animationSequence = 21;
                    }
                    else
                    {
                        if (m_animationSequence < 1 || m_animationSequence > 3)
                        {
                            m_animationSequence = 1;
                        }
                    }
                    break;
                case 1:
                    if (PositionService.IsFloatingOrFixed)
                    {
                        m_animationSequence = 22;
                    }
                    else
                    {
                        if (m_animationSequence < 4 || m_animationSequence > 6)
                        {
                            m_animationSequence = 4;
                        }
                    }
                    break;
                case 2:
                    if (PositionService.IsFloatingOrFixed)
                    {
                        m_animationSequence = 23;
                    }
                    else
                    {
                        if (m_animationSequence < 7 || m_animationSequence > 9)
                        {
                            m_animationSequence = 7;
                        }
                    }
                    break;
                case 3:
                    if (PositionService.IsFloatingOrFixed)
                    {
                        m_animationSequence = 24;
                    }
                    else
                    {
                        if (m_animationSequence < 10 || m_animationSequence > 12)
                        {
                            m_animationSequence = 10;
                        }
                    }
                    break;
                case 4:
                    if (PositionService.IsFloatingOrFixed)
                    {
                        m_animationSequence = 25;
                    }
                    else
                    {
                        if (m_animationSequence < 13 || m_animationSequence > 15)
                        {
                            m_animationSequence = 13;
                        }
                    }
                    break;

                default:
                    m_animationSequence = -1;
                    break;
            }


            // Runs after the switch, so once DoWork has finished the frame ends at 0 and the timer
            // stays off until the next activation enables it.
            if (m_working == false)
            {
                m_animationSequence = 0;
                m_AnimationTimer.Enabled = false;
            }

            m_header.Refresh();
        }

        /// <summary>
        /// The base loop only waits for cancellation, sleeping one second at a time, so a cancel
        /// may take up to a second to be noticed. An override that does not call this method must
        /// clear IsWorking itself for the tick handler to stop the timer.
        /// </summary>
        protected virtual void DoWork()
        {
            while (!(this.Cancel == true))
            {
                System.Threading.Thread.Sleep(1000);
            }

            m_working = false;
        }

        #region Controls

        /// <summary>
        /// Read-only view of the flag that OnDeactivate raises and OnActivated clears before
        /// starting a new worker.
        /// </summary>
        protected bool Cancel
        {
            get { return m_cancel; }
        }

        #endregion

        #region Properties

        private bool m_allowCancel;
        public bool AllowCancel
        {
            get { return m_allowCancel; }
            set { m_allowCancel = value; }
        }

        /// <summary>
        /// Frame values: 0 idle, 1–15 cycling frames, 21–25 float/fixed frames, -1 for level -1 or
        /// unknown levels. Only the tick handler and OnDeactivate write it.
        /// </summary>
        private int m_animationSequence;
        public int AnimationSequence
        {
            get { return m_animationSequence; }
        }

        private int m_animationLength;
        public int AnimationLength
        {
            get { return m_animationLength; }
            set { m_animationLength = value; }
        }

        public int AnimationInterval
        {
            get { return m_AnimationTimer.Interval; }
            set { m_AnimationTimer.Interval = value; }
        }

        private bool m_pauseWhenComplete;
        public bool PauseWhenComplete
        {
            get { return m_pauseWhenComplete; }
            set { m_pauseWhenComplete = value; }
        }

        private System.Threading.Thread m_workThread;

        /// <summary>
        /// Written on the UI thread in OnActivated and on the worker thread at the end of DoWork;
        /// IsWorking lets derived classes set it too.
        /// </summary>
        private bool m_working;
        public bool IsWorking
        {
            get { return m_working; }
            set { m_working = value; }
        }

        private bool m_hasError;
        public bool HasError
        {
            get { return m_hasError; }
            set { m_hasError = value; }
        }

        private bool m_cancel;
        #endregion
    }
}
