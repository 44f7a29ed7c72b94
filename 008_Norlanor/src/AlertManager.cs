using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml.Serialization;
using Norlanor.Configuration.Generic;
using System.IO;
using System.Runtime.InteropServices;   //Requires PInvoke

namespace Norlanor
{
    /// <summary>
    /// Keeps two independent playback tracks, each with its own current alert, play count and
    /// timer: UI alerts and audible-only alerts. UI alerts wait in two pending lists, interrupting
    /// and passive, and audible-only alerts in their own queue. Changes to each pending list lock
    /// on that list.
    /// </summary>
    public class AlertManager
    {
        #region private fields
        private const string LOGGER_NAME = "Norlanor.AlertManager";

        private Alert _currentUIAlert;
        /// <summary>
        /// Plays left for the current UI alert. Each play uses one, and the timer stops when it
        /// reaches 0.
        /// </summary>
        private int _currentUI_AudioPlaysRemaining;
        private System.Windows.Forms.Timer _currentUIAudibleTimer;

        private Alert _currentAudibleOnlyAlert;
        private int _currentAudibleOnlyPlaysRemaining;
        private List<Alert> _audibleOnlyPendingAlerts;
        private System.Windows.Forms.Timer _currentAudibleOnlyTimer;

        private List<Alert> _interruptPendingAlerts;
        private List<Alert> _passivePendingAlerts;

        private string _defaultAudioFile;
        private int _defaultMaxPlayCount;
        private int _defaultPlayIntervalSeconds;
        #endregion

        #region public properties
        /// <summary>
        /// The default audio file to play
        /// If _currentUIAlert (or _currentAudibleOnlyAlert) is null or a given alert doesn't specify an audio file, this audio file is played
        /// The specified file can be specified directly with a full path or relative to the application's sounds folder
        /// </summary>
        public string DefaultAudioFile
        {
            get { return _defaultAudioFile; }
            set
            {
                // Stored exactly as given, whether a full path or a name under the sounds folder.
                // playAlertAudio repeats this lookup at play time.
                if (File.Exists(value))
                {
                    _defaultAudioFile = value;
                }
                else
                {
                    if (!File.Exists(NorlanorCore.Instance.EnvironmentManager.AppPath + "sounds\\" + value))
                        throw new ArgumentException("Default audio file not found");
                    _defaultAudioFile = value;
                }
            }
        }

        /// <summary>
        /// Sets the default number of times an audio clip will be played 
        /// Overridden by specifying and _currentUIAlert/_currentAudibleOnlyAlert.MaxPlayCount
        /// </summary>
        public int DefaultMaxPlayCount
        {
            get { return _defaultMaxPlayCount; }
            set
            {
                if (value < 0)
                    throw new ArgumentOutOfRangeException("DefaultMaxPlayCount", "Assigned value cannot be less than zero.");
                _defaultMaxPlayCount = value;
            }
        }

        /// <summary>
        /// Sets the default number of seconds to wait before playing again  
        /// Overridden by nonzero _currentUIAlert/_currentAudibleOnlyAlert.PlayIntervalSeconds
        /// </summary>
        public int DefaultPlayIntervalSeconds
        {
            get { return _defaultPlayIntervalSeconds; }
            set
            {
                if (value <= 0)
                    throw new ArgumentOutOfRangeException("DefaultPlayIntervalSeconds", "Assigned value cannot be zero or a negative number.");
                _defaultPlayIntervalSeconds = value;
            }
        }

        /// <summary>
        /// Alert currently active - unless alert marked to not interrupt, UX should move to view so user can see it 
        /// Setting to null ends audio repeating
        /// </summary>
        public Alert CurrentAlert
        {
            get { return _currentUIAlert; }
            set
            {
                bool newAlert = false;
                // Compared before assignment. Reassigning the same alert keeps its remaining play
                // count, so it continues the sequence rather than restarting it. Each such
                // reassignment that finds plays left still plays once and uses one up.
                if (_currentUIAlert != value)
                    newAlert = true;

                //save as active alert
                _currentUIAlert = value;

                // Setting null does not stop the timer. The tick handler returns early while the
                // current alert is null, which is what ends the repeats.
                if(_currentUIAlert == null)
                {
                    return;
                }

                // The current UI alert is taken out of its pending list, so an alert shown as
                // current is no longer listed as pending.
                if(_currentUIAlert.InterruptUser)
                    removeInterruptingAlertFromList(_currentUIAlert.Id);
                else
                    removePassiveAlertFromList(_currentUIAlert.Id);

                //handle audio
                if (_currentUIAlert.Audible)
                {
                    if (newAlert)
                        //first time play for this sound
                        _currentUI_AudioPlaysRemaining = (_currentUIAlert.MaxPlayCount <= 0 ? _defaultMaxPlayCount : _currentUIAlert.MaxPlayCount);
                    
                    //play if there's a play remaining
                    if (_currentUI_AudioPlaysRemaining > 0)
                    {
                        //play audio
                        playAlertAudio(_currentUIAlert);
                        _currentUI_AudioPlaysRemaining--;

                        //start playing audio repeatedly
                        if (_currentUI_AudioPlaysRemaining > 0)
                        {
                            _currentUIAudibleTimer.Enabled = true;
                            //set timer interval
                            //alert will override default
                            if (_currentUIAlert.PlayIntervalSeconds > 0)
                                _currentUIAudibleTimer.Interval = _currentUIAlert.PlayIntervalSeconds * 1000;
                            else
                                _currentUIAudibleTimer.Interval = _defaultPlayIntervalSeconds * 1000;
                        }
                    }
                }
                else
                    // A silent alert ends the repeats of an audible one that it replaces.
                    _currentUI_AudioPlaysRemaining = 0;
            }
        }

        /// <summary>
        /// Internal property to handle play of audible only alerts
        /// Notifications like driver down (unlikely to be accessing the UI)
        /// </summary>
        internal Alert CurrentAudibleOnlyAlert
        {
            get { return _currentAudibleOnlyAlert; }
            set
            {
                bool newAlert = false;
                if (_currentAudibleOnlyAlert != value)
                    newAlert = true;

                //save as active alert
                _currentAudibleOnlyAlert = value;

                if (_currentAudibleOnlyAlert == null)
                {
                    return;
                }

                // Same as for UI alerts: the current audible-only alert no longer sits in the
                // audible-only queue.
                removeAudibleOnlyFromList(_currentAudibleOnlyAlert.Id);

         
                //handle audio
                if (_currentAudibleOnlyAlert.Audible)
                {
                    if (newAlert)
                        //first time play for this sound
                        _currentAudibleOnlyPlaysRemaining = (_currentAudibleOnlyAlert.MaxPlayCount <= 0 ? _defaultMaxPlayCount : _currentAudibleOnlyAlert.MaxPlayCount);
                    
                    // A count of 1 plays once and clears the current alert at once, without a
                    // timer. The next audible-only registration then finds no current alert and
                    // starts playing immediately instead of being queued.
                    if (_currentAudibleOnlyPlaysRemaining == 1)
                    {
                        //Only play once
                        playAlertAudio(_currentAudibleOnlyAlert);
                        _currentAudibleOnlyAlert = null;
                        _currentAudibleOnlyPlaysRemaining = 0;
                    }
                    else
                    {
                        //Play a few times for a repeat sound
                        playAlertAudio(_currentAudibleOnlyAlert);
                        _currentAudibleOnlyPlaysRemaining--;

                        //start playing audio repeatedly
                        if (_currentAudibleOnlyPlaysRemaining > 0)
                        {
                            _currentAudibleOnlyTimer.Enabled = true;

                            //set timer interval
                            //alert will override default
                            if (_currentAudibleOnlyAlert.PlayIntervalSeconds > 0)
                                _currentAudibleOnlyTimer.Interval = _currentAudibleOnlyAlert.PlayIntervalSeconds * 1000;
                            else
                                _currentAudibleOnlyTimer.Interval = _defaultPlayIntervalSeconds * 1000;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// List of queued interrupting alerts
        /// </summary>
        public List<Alert> InterruptPendingAlerts
        {
            get { return _interruptPendingAlerts; }
        }

        /// <summary>
        /// List of queued passive alerts
        /// </summary>
        public List<Alert> PassivePendingAlerts
        {
            get { return _passivePendingAlerts; }
        }

        #endregion

        #region constructor/destructor

        internal AlertManager()
        {
            _currentUIAlert = null;
            _currentAudibleOnlyAlert = null;
            _interruptPendingAlerts = new List<Alert>();
            _passivePendingAlerts = new List<Alert>();
            _audibleOnlyPendingAlerts = new List<Alert>();

            // System.Windows.Forms.Timer raises Tick on the thread running the message loop, so
            // all repeated playback happens on the UI thread.
            _currentUIAudibleTimer = new System.Windows.Forms.Timer();
            _currentUIAudibleTimer.Tick += new System.EventHandler(currentUIAudibleTimer_Tick);

            _currentAudibleOnlyTimer = new System.Windows.Forms.Timer();
            _currentAudibleOnlyTimer.Tick += new System.EventHandler(currentAudibleOnlyTimer_Tick);

            //insure minimum state is maintained
            _defaultMaxPlayCount = 1;
        }

        ~AlertManager()
        {
            Dispose(false);
        }

         protected virtual void Dispose(bool Disposing)
         {
             // Called with false from the finalizer. Only references are dropped there, since the
             // timers are managed objects that may already have been finalized.
             if (Disposing)
             {
                 // Ensure timer is killed
                 if (_currentUIAudibleTimer != null)
                 {
                     _currentUIAudibleTimer.Enabled = false;
                     // Removing with a new delegate works because delegates compare equal by
                     // target and method.
                     _currentUIAudibleTimer.Tick -= new System.EventHandler(currentUIAudibleTimer_Tick);
                 }

                 if (_currentAudibleOnlyTimer != null)
                 {
                     _currentAudibleOnlyTimer.Enabled = false;
                     _currentAudibleOnlyTimer.Tick -= new System.EventHandler(currentAudibleOnlyTimer_Tick);
                 }
             }
             _currentUIAlert = null;
             _currentAudibleOnlyAlert = null;
             _interruptPendingAlerts = null;
             _passivePendingAlerts = null;
             _audibleOnlyPendingAlerts = null;
        }
        #endregion

        #region private functions

        /// <summary>
        /// Play alert sound if assigned
        /// Applies minimum volume and/or momentary unmute from alert as appropriate
        /// </summary>
        /// <param name="alert"></param>
        private void playAlertAudio(Alert alert)
        {
            bool temporaryUnMute = false;
            // The volume is read before any change. Volume and mute are each restored only if this
            // call changed them.
            int initVolume = NorlanorCore.Instance.DeviceManager.AUDIO_VolumePct;
            if (alert.MinVolume > initVolume)
                NorlanorCore.Instance.DeviceManager.AUDIO_VolumePct = alert.MinVolume;

            if ((NorlanorCore.Instance.DeviceManager.AUDIO_Mute) && (alert.OverrideMute))
            {
                temporaryUnMute = true;
                NorlanorCore.Instance.DeviceManager.AUDIO_Mute = false;
            }

            // SND_ASYNC returns before the sound has finished, so a sound played at a raised
            // volume or unmuted is played to its end before they are put back.
            int flags = PInvoke.SND_FILENAME | (alert.MinVolume > initVolume || temporaryUnMute ? 0 : PInvoke.SND_ASYNC);
            if (!string.IsNullOrEmpty(alert.AudioFile))
            {
                //Play alert's sound
                if (System.IO.File.Exists(alert.AudioFile))
                    PInvoke.PlaySound(alert.AudioFile, System.IntPtr.Zero, flags);
                else
                    PInvoke.PlaySound(NorlanorCore.Instance.EnvironmentManager.AppPath + "sounds\\" + alert.AudioFile, System.IntPtr.Zero, flags);
            }
            else
            {
                //Play default sound
                if (System.IO.File.Exists(_defaultAudioFile))
                    PInvoke.PlaySound(_defaultAudioFile, System.IntPtr.Zero, flags);
                else
                    PInvoke.PlaySound(NorlanorCore.Instance.EnvironmentManager.AppPath + "sounds\\" + _defaultAudioFile, System.IntPtr.Zero, flags);
            }

            if (alert.MinVolume > initVolume)
                NorlanorCore.Instance.DeviceManager.AUDIO_VolumePct = initVolume;

            if (temporaryUnMute)
                NorlanorCore.Instance.DeviceManager.AUDIO_Mute = true;
        }

        /// <summary>
        /// UI timer tick - play audio if still relevant
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void currentUIAudibleTimer_Tick(object sender, EventArgs e)
        {
            //avoid playing if alert was removed or no play remains
            if (_currentUIAlert == null || _currentUI_AudioPlaysRemaining <= 0)
                return;

            playAlertAudio(_currentUIAlert);
            _currentUI_AudioPlaysRemaining--;

            //end repeating if done
            if (_currentUI_AudioPlaysRemaining == 0)
                _currentUIAudibleTimer.Enabled = false;

        }

        /// <summary>
        /// Audible only timer tick - play audio if still relevant
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void currentAudibleOnlyTimer_Tick(object sender, EventArgs e)
        {
            //avoid playing if alert was removed or no play remains
            if (_currentAudibleOnlyAlert == null || _currentAudibleOnlyPlaysRemaining <= 0)
                return;

            playAlertAudio(_currentAudibleOnlyAlert);
            _currentAudibleOnlyPlaysRemaining--;

            //end repeating if done
            if (_currentAudibleOnlyPlaysRemaining == 0)
            {
                _currentAudibleOnlyTimer.Enabled = false;
                // Played out: as after a single play, the next registration plays at once.
                _currentAudibleOnlyAlert = null;
                startPendingAudibleOnlyAlerts();
            }
        }

        /// <summary>
        /// Starts the queued audible-only alerts in turn while none is current, after one has
        /// played out or been removed.
        /// </summary>
        private void startPendingAudibleOnlyAlerts()
        {
            while (_currentAudibleOnlyAlert == null && _audibleOnlyPendingAlerts.Count > 0)
            {
                // Assigning through the property removes the alert from the pending list and
                // starts it. An alert that plays only once clears itself, so the loop moves on to
                // the next one. It stops once an alert has set up repeats or the list is empty.
                CurrentAudibleOnlyAlert = _audibleOnlyPendingAlerts[0];  //this will remove it from the list
                // On the UI thread (timer ticks run there) this pause holds the UI for one second
                // per alert. PlaySound with SND_ASYNC returns at once, and a later call replaces a
                // sound still playing, so this pause is the only gap between back-to-back single
                // plays.
                System.Threading.Thread.Sleep(1000);
            }
        }

        /// <summary>
        /// Remove an alert from the list of Audible only pending alerts
        /// </summary>
        /// <param name="idToRemove"></param>
        /// <returns></returns>
        private bool removeAudibleOnlyFromList(string idToRemove)
        {
            bool removed = false;
            lock (_audibleOnlyPendingAlerts)
            {
                // Removes the first match only. Ids are GUIDs from registration, so at most one
                // should match.
                int foundIndex = _audibleOnlyPendingAlerts.FindIndex(a => a.Id == idToRemove);
                if (foundIndex >= 0)
                {
                    _audibleOnlyPendingAlerts.RemoveAt(foundIndex);
                    removed = true;
                }
            }
            return removed;
        }

        /// <summary>
        /// Remove an alert from the list of pending interrupt alerts
        /// </summary>
        /// <param name="idToRemove"></param>
        /// <returns></returns>
        private bool removeInterruptingAlertFromList(string idToRemove)
        {
            bool removed = false;
            lock (_interruptPendingAlerts)
            {
                int foundIndex = _interruptPendingAlerts.FindIndex(a => a.Id == idToRemove);
                if (foundIndex >= 0)
                {
                    _interruptPendingAlerts.RemoveAt(foundIndex);
                    removed = true;
                }
            }
            return removed;
        }

        /// <summary>
        /// Remove an alert from the list of pending non-interrupt alerts
        /// </summary>
        /// <param name="idToRemove"></param>
        /// <returns></returns>
        private bool removePassiveAlertFromList(string idToRemove)
        {
            bool removed = false;
            lock (_passivePendingAlerts)
            {
                int foundIndex = _passivePendingAlerts.FindIndex(a => a.Id == idToRemove);
                if (foundIndex >= 0)
                {
                    _passivePendingAlerts.RemoveAt(foundIndex);
                    removed = true;
                }
            }
            return removed;
        }

        /// <summary>
        /// Recursively searches configuration file contents to find the configuration entry containing the specified alert item.
        /// Returns null if not found
        /// </summary>
        /// <param name="model"></param>
        /// <returns></returns>
        private Group FindAlertMsgConfigurationsGroup(GenericBase model)
        {
            // Depth-first in document order, so the first matching group wins. A node that is not
            // a Group ends that branch.
            if (model == null || !(model is Group))
                return null;
            if (model.Name.Equals("AlertMsgConfigurations"))
                return (Group)model;

            foreach (GenericBase subModel in ((Group)model).SubGroups)
            {
                Group found = FindAlertMsgConfigurationsGroup(subModel);
                if (found != null)
                    return found;
            }

            return null;
        }

        #endregion

        #region public functions
        /// <summary>
        /// Register a new alert to be displayed - higher priority alerts first
        /// </summary>
        /// <param name="newAlert"></param>
        public string RegisterAlert(Alert newAlert)
        {
            if (newAlert == null)
                throw new ArgumentNullException("Attempted to register a null alert object.");

            //assign an alert ID
            (newAlert).SetAlertId();

            //Either if a notification of an issue that does not require rendering a UI 
            //such as repeated "Thermostat Offline" messages 
            //    or an alert with no state <not UI oriented>, but with Audible  
            if (newAlert.Audible && string.IsNullOrEmpty(newAlert.State))
            {
                // If nothing is playing, the alert starts at once through the property setter and
                // never enters the pending list.
                if (CurrentAudibleOnlyAlert == null)
                {
                    CurrentAudibleOnlyAlert = newAlert;
                }
                else
                {
                    lock (_audibleOnlyPendingAlerts)
                    {
                        _audibleOnlyPendingAlerts.Add(newAlert);
                    }
                }
            }
            else  //UI <Non Audible or otherwise>
            {
                //high priority - non-navigable and/or concurrent with other UI
                if (newAlert.InterruptUser)
                {
                    lock (_interruptPendingAlerts)
                    {
                        _interruptPendingAlerts.Add(newAlert);
                    }
                }
                else
                {
                    lock (_passivePendingAlerts)
                    {
                        _passivePendingAlerts.Add(newAlert);
                    }
                }
            }

            return newAlert.Id;
        }

        /// <summary>
        /// Register a new alert to be displayed - higher priority alerts first
        /// </summary>
        /// <param name="alertConfig"></param>
        public string RegisterAlert(Group alertConfig)
        {
            if (alertConfig == null)
                throw new ArgumentNullException("Attempted to register a null alert object.");
            
            return RegisterAlert(new Alert(alertConfig));
        }

        /// <summary>
        /// Returns the alert group configuration data from the specified applicaton block configuration file - if found.
        /// Returns null if not found.
        /// </summary>
        /// <param name="appConfigFile"></param>
        /// <param name="alertName"></param>
        /// <returns></returns>
        public Group FindAlertGroupByName(string appConfigFile, string alertName)
        {

            if (string.IsNullOrEmpty(appConfigFile))
                throw new ArgumentException("Application block configuration file name is null or empty.");
           
            // The containment check ignores case. A name that does not contain AppPath is taken as
            // relative to AppPath.
            if(!appConfigFile.ToLower().Contains(NorlanorCore.Instance.EnvironmentManager.AppPath.ToLower()))
                appConfigFile = NorlanorCore.Instance.EnvironmentManager.AppPath + appConfigFile;

            if (!System.IO.File.Exists(appConfigFile))
                throw new ArgumentException(string.Format("Application block configuration file:{0} doesn't exist.", appConfigFile));

            // The file must contain a group named AlertMsgConfigurations, because the search
            // result is used directly. SingleOrDefault gives null when no subgroup has the name
            // and throws InvalidOperationException when more than one does.
            return FindAlertMsgConfigurationsGroup(Configuration.Generic.Configuration.FromXMLFile(appConfigFile).RootGroup)
                .SubGroups.SingleOrDefault(theGroup => theGroup.Name.Equals(alertName));
        }

        /// <summary>
        /// Remove an alert with a given Id from the pending lists
        /// </summary>
        /// <param name="alertId">Alert ID to remove</param>
        /// <returns>true if the alert was found and removed</returns>
        public bool RemoveAlertById(string alertId)
        {
            bool removed = false;
  
            bool inUI = false;
            if (string.IsNullOrEmpty(alertId))
                throw new ArgumentNullException("Alert Id was null or empty.");

            lock (_interruptPendingAlerts)
            {
                int foundIndex = _interruptPendingAlerts.FindIndex(a => a.Id == alertId);
                if (foundIndex >= 0)
                {
                    // Alert does not override Equals, so this is reference equality. The current
                    // UI alert is left in its list and the later searches are skipped, so the call
                    // returns false.
                    if ((_currentUIAlert != null) && (_interruptPendingAlerts[foundIndex].Equals(_currentUIAlert))) 
                    {
                        inUI = true;
                    }
                    else
                    {
                        _interruptPendingAlerts.RemoveAt(foundIndex);
                        removed = true;
                    }
                }
            }
               
            //no need if found in one
            if(!inUI && !removed)
            {
                lock (_passivePendingAlerts)
                {
                    int foundIndex = _passivePendingAlerts.FindIndex(a => a.Id == alertId);
                    if (foundIndex >= 0)
                    {
                        if ((_currentUIAlert != null) && (_passivePendingAlerts[foundIndex].Equals(_currentUIAlert)))
                        {
                            inUI = true;
                        }
                        else
                        {
                            _passivePendingAlerts.RemoveAt(foundIndex);
                            removed = true;
                        }
                    }
                }
            }

            // Audible-only alerts are checked only when neither UI list held the Id. The one
            // playing now is checked before the queue.
            if(!inUI && !removed)
            {
                //check for current and queued audible only alerts
                if ((CurrentAudibleOnlyAlert != null) && (CurrentAudibleOnlyAlert.Id.Equals(alertId)))
                {
                    // Clearing the current alert ends its repeats, since the tick handler returns
                    // while it is null.
                    CurrentAudibleOnlyAlert = null;
                    // The queue moves on as when an alert has played out.
                    startPendingAudibleOnlyAlerts();
                    removed = true;
                }
                else
                    removed = removeAudibleOnlyFromList(alertId);
            }

            return removed;
        }  

        /// <summary>
        /// Remove an alert with a given Name property from the pending lists
        /// </summary>
        /// <param name="alertName">Alert Name to remove</param>
        /// <returns>true if the alert was found and removed</returns>
        public bool RemoveAlertByName(string alertName)
        {
            bool removed = false;
           
            bool inUI = false;
            if (string.IsNullOrEmpty(alertName))
                throw new ArgumentNullException("Alert Name was null or empty.");

            lock (_interruptPendingAlerts)
            {
                // Name.Equals is called on every queued alert, so each must have a non-null Name.
                // FindAll returns a new list, never null, so removing from the source list inside
                // the loop is allowed.
                List<Alert> foundItems = _interruptPendingAlerts.FindAll(a => a.Name.Equals(alertName));
                if (foundItems != null)
                {
                    if (foundItems.Count > 0)
                    {
                        foreach (Alert found in foundItems)
                        {
                            if ((_currentUIAlert != null) && (found.Equals(_currentUIAlert)))
                            {
                                //Defer removal of current alert until UX calls RemoveAlert
                                inUI = true;
                            }
                            else
                            {
                                _interruptPendingAlerts.Remove(found);
                                removed = true;
                            }
                        }
                        foundItems.Clear();
                    }
                }
            }

            lock (_passivePendingAlerts)
            {
                List<Alert> foundItems = _passivePendingAlerts.FindAll(a => a.Name.Equals(alertName));
                if (foundItems != null)
                {
                    if (foundItems.Count > 0)
                    {
                        foreach (Alert found in foundItems)
                        {
                            if ((_currentUIAlert != null) && (found.Equals(_currentUIAlert)))
                            {
                                //Defer removal of current alert until UX calls RemoveAlert
                                inUI = true;
                            }
                            else
                            {
                                _passivePendingAlerts.Remove(found);
                                removed = true;
                            }
                        }
                        foundItems.Clear();
                    }
                }
            }

            // Unlike RemoveAlertById, every list is searched and all matches are removed.
            if ((CurrentAudibleOnlyAlert != null) && (CurrentAudibleOnlyAlert.Name.Equals(alertName)))
            {
                CurrentAudibleOnlyAlert = null;
                removed = true;
            }

            lock (_audibleOnlyPendingAlerts)
            {
                List<Alert> foundItems = _audibleOnlyPendingAlerts.FindAll(a => a.Name.Equals(alertName));
                if (foundItems != null)
                {
                    if (foundItems.Count > 0)
                    {
                        foreach (Alert found in foundItems)
                        {
                            _audibleOnlyPendingAlerts.Remove(found);
                            removed = true;
                        }
                        foundItems.Clear();
                    }
                }
            }

            // The queue moves on as when an alert has played out.
            startPendingAudibleOnlyAlerts();

            // Returns false whenever a match is the current UI alert, even if other matches were
            // removed.
            if (inUI)
                return false;

            return removed;
        }                          
        #endregion 
    }
   
    #region alert definition
    /// <summary>
    /// XmlSerializer needs the public parameterless constructor. Id has only a getter, so
    /// serialization neither writes nor reads it, and a deserialized alert gets its Id at
    /// registration.
    /// </summary>
    [XmlType("Alert")]
    public class Alert
    {
        #region private fields
        private string _id;
        private string _name;
        private string _state;  
        private string _messageRK;
        private string _titleRK;
        private string _message;
        private string _title;
        private bool _interruptUser;
        private bool _audible;
        private string _audioFile;
        private int _maxPlayCount;
        private int _playIntervalSeconds;
        private int _minVolume;
        private bool _overrideMute;
        private bool _autoHide;
        private int _hideWaitSeconds;

        #endregion
 
        #region public properties
        /// <summary>
        /// Read only Identifier - generated at registration
        /// </summary>
        public string Id
        {
            get { return _id; }
        }

        /// <summary>
        /// Alert name - required
        /// </summary>
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        /// <summary>
        /// State name associated with the alert (for IHM)
        /// - <Blank>              <<<- Audible Alerts Only
        /// - MessageOnly          <<<- Non-interrupting as for showing on remote/keypad  (ex. TimedProgram)
        /// - TimedMessage         <<<- Interrupting alert that goes away on its own
        /// - ConfirmMessage       <<<- Interrupting alert that requires user to acknowledge
        /// - OptionMessage        <<<- Interrupting alert that required user to select one of two options to replace "Message1.3|Message1.1" handling
        /// - BatteryLowMessage    <<<- Non-interrupting as for showing on multiple screens
        /// </summary>
        public string State
        {
            get { return _state; }
            set { _state = value; }
        }
       
      

        /// <summary>
        /// Message resource key
        /// </summary>
        public string MessageRK
        {
            get { return _messageRK; }
            set { _messageRK = value; }
        }

        /// <summary>
        /// Title resource key
        /// </summary>
        public string TitleRK
        {
            get { return _titleRK; }
            set { _titleRK = value; }
        }

        /// <summary>
        /// Message text to display
        /// </summary>
        public string Message
        {
            get
            {
                // A resource key takes precedence over a Message assigned directly. The text is
                // looked up again on every read and overwrites the stored value. Null becomes an
                // empty string.
                if (!string.IsNullOrEmpty(_messageRK)) 
                    _message = CultureManager.GetString(_messageRK);
                if (_message == null)
                    _message = string.Empty; 
                return _message;
            }
            set { _message = value; }
        }

        /// <summary>
        /// Title string
        /// </summary>
        public string Title
        {
            get
            {
                // Same precedence as Message: the resource key wins and is looked up on every
                // read.
                if (!string.IsNullOrEmpty(_titleRK))
                    _title = CultureManager.GetString(_titleRK);
                if (_title == null)
                    _title = string.Empty; 
                return _title;
            }
            set { _title = value; }
        }

        /// <summary>
        /// Determines the alert state and priority
        /// </summary>
        public bool InterruptUser
        {
            get { return _interruptUser; }
            set { _interruptUser = value; }
        }

        /// <summary>
        /// Determines whether an audio file will be played
        /// </summary>
        public bool Audible
        {
            get { return _audible; }
            set { _audible = value; }
        }

        /// <summary>
        /// The specific audio file to play when the alert is presented
        /// </summary>
        public string AudioFile
        {
            get { return _audioFile; }
            set
            {
                // Checked at assignment. A file found neither as given nor under the sounds folder
                // throws, and this also applies while loading from configuration.
                if (File.Exists(value))
                {
                    _audioFile = value;
                }
                else
                {
                    if (!File.Exists(NorlanorCore.Instance.EnvironmentManager.AppPath + "sounds\\" + value))
                        throw new ArgumentException("Alert audio file not found");
                    _audioFile = value;
                }
            }
        }

        /// <summary>
        /// Sets the number of times an audio clip will be played
        /// Alert value overrides default.
        /// If not set, manager uses default in house value
        /// </summary>
        public int MaxPlayCount
        {
            get { return _maxPlayCount; }
            set
            {
                if (value < 0)
                    throw new ArgumentOutOfRangeException("MaxPlayCount", "Assigned value cannot be less than zero.");
                _maxPlayCount = value;
            }
        }

        /// <summary>
        /// Sets the number of seconds to wait before playing again
        /// Alert value overrides default
        /// If not set, manager uses default in house value
        /// </summary>
        public int PlayIntervalSeconds
        {
            get { return _playIntervalSeconds; }
            set
            {
                // 0 is the unset value that the manager replaces with its default. Only an alert
                // never assigned here has it, because this setter rejects 0.
                if (value <= 0)
                    throw new ArgumentOutOfRangeException("PlayIntervalSeconds", "Assigned value cannot be zero or a negative number.");
                _playIntervalSeconds = value; 
            }
        }

        /// <summary>
        /// The minimum volume level at which to play any audio for this alert
        /// </summary>
        public int MinVolume
        {
            get { return _minVolume; }
            set
            {
                if (value < 0)
                    throw new ArgumentOutOfRangeException("MinVolume", "Assigned value cannot be less than zero.");
                _minVolume = value;
            }
        }

        /// <summary>
        /// When true device will momentarily be un-muted (if muted) for the duration, say notifying of anomaly such as no network comm  
        /// </summary>
        public bool OverrideMute
        {
            get { return _overrideMute; }
            set { _overrideMute = value; }
        }

        /// <summary>
        /// When true alert will be displayed for HideWaitSeconds
        /// </summary> 
        public bool AutoHide
        {
            get { return _autoHide; }
            set { _autoHide = value; }
        }

        /// <summary>
        /// Sets the number of seconds to wait to hiding an alert that should autohide after a displayed.
        /// Defaults to zero.  Can't be set to zero or less
        /// </summary>
        public int HideWaitSeconds
        { 
            get { return _hideWaitSeconds; }
            set
            {
                // Starts at 0 like PlayIntervalSeconds, and this setter rejects 0, so 0 only ever
                // means unassigned.
                if (value <= 0)
                    throw new ArgumentOutOfRangeException("HideWaitSeconds", "Assigned value cannot be zero or a negative number.");
                _hideWaitSeconds = value;
            }
        }
        #endregion

        #region constructors
        /// <summary>
        /// Default constructor, required for serialization, not called directly.
        /// </summary>
        public Alert()
        {
            
        }

        /// <summary>
        /// Constructor to initialize Alert from a configration group
        /// </summary>
        /// <param name="alertConfig"></param>
        public Alert(Group alertConfig)
        {
            // Id is not set here; RegisterAlert assigns it.
            Name = alertConfig.Name;
            foreach (Element alertElem in alertConfig.ChildElements)
            {
                // Unknown keys are ignored, and missing keys keep their defaults. The casts unbox,
                // so Value must hold exactly a bool or an int. A boxed value of any other numeric
                // type throws InvalidCastException. The setters' range checks also apply here.
                switch (alertElem.Key)
                {
                    case "State":
                        State = alertElem.StringValue;
                        break;
                    case "MessageRK":
                        MessageRK = alertElem.StringValue;
                        break;
                    case "TitleRK":
                        TitleRK = alertElem.StringValue;
                        break;
                    case "AutoHide":
                        AutoHide = (bool)alertElem.Value;
                        break;
                    case "HideWaitSeconds":
                        HideWaitSeconds = (int)alertElem.Value;
                        break;              
                    case "Audible":
                        Audible = (bool)alertElem.Value;
                        break;
                    case "AudioFile":
                        AudioFile = alertElem.StringValue;
                        break;
                    case "InterruptUser":
                        InterruptUser = (bool)alertElem.Value;
                        break;
                    case "MaxPlayCount":
                        MaxPlayCount = (int)alertElem.Value;
                        break;
                    case "PlayIntervalSeconds":
                        PlayIntervalSeconds = (int)alertElem.Value;
                        break;
                    case "MinVolume":
                        MinVolume = (int)alertElem.Value;
                        break;
                    case "OverrideMute":
                        OverrideMute = (bool)alertElem.Value;
                        break;
                }
            }
        }

  
        #endregion

        #region public functions
        /// <summary>
        /// Internal method used at registration to assign a unique alert ID
        /// </summary>
        /// <returns></returns>
        internal string SetAlertId()
        {
            // A fresh GUID string, so two registrations never share an Id.
            _id = Guid.NewGuid().ToString();
            return _id;
        }
        #endregion
    }
    #endregion
}
