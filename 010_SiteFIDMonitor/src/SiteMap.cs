/*
 * One map layer of a site, serialized into sites.xml together with its site. The setters for
 * Description, FileName, MinView and MaxView mark the layer dirty; IsActive, SystemID, IsAvailable
 * and CurrentOverlayIndex do not. SystemID 0 and 1 are the built-in layers that SiteEventService
 * creates. The default of -1 makes IsAvailable depend on the map file existing. Clone copies the
 * stored values and clears the dirty flag.
 */
using System;
using Norlanor.Workflow.Jobs;

namespace SiteFID_Monitor
{
    public class SiteMap : ICloneable
    {
        bool m_isDirty = false;
        string m_desc = null;
        string m_fileName = null;
        double m_minView = 1.0;
        double m_maxView = 10000.0;

        bool m_isActive = false;
        bool m_isAvailable = false;
        int m_currentOverlayIndex;
        int m_SystemID = -1;

        public SiteMap()
        {
            m_minView = 1.0;
            m_maxView = 10000.0;
            m_SystemID = -1;
        }

        private void PropertyChanged()
        {
            m_isDirty = true;
        }

        /// <summary>
        /// Not serialized. XmlSerializer assigns properties through their setters, so a layer read
        /// from sites.xml comes back dirty if any of the marking properties were present.
        /// </summary>
        [System.Xml.Serialization.XmlIgnoreAttribute]
        public bool IsDirty
        {
            get { return m_isDirty; }
            set { m_isDirty = value; }
        }

        public string Description
        {
            get { return m_desc; }
            set
            {
                m_desc = value;
                PropertyChanged();
            }
        }

        public string FileName
        {
            get { return m_fileName; }
            set
            {
                m_fileName = value;
                PropertyChanged();
            }
        }

        public double MinView
        {
            get { return m_minView; }
            set 
            {
                // Both zero and double.MinValue, the most negative double, are stored as 1.0. For
                // example, setting MinView to 0 leaves 1.0.
                if ((value == 0) || (value == double.MinValue))
                {
                    m_minView = 1.0;
                }
                else
                {
                    m_minView = value;
                }
                
                PropertyChanged();
            }
        }

        public double MaxView
        {
            get { return m_maxView; }
            set 
            {
                // Uses the same substitution as MinView. Setting 0 stores 1.0, not the
                // constructor's default of 10000.0.
                if ((value == 0) || (value == double.MinValue))
                {
                    m_maxView = 1.0;
                }
                else
                {
                    m_maxView = value;
                }
                PropertyChanged();
            }
        }

        public bool IsActive
        {
            get { return m_isActive; }
            set
            {
                m_isActive = value;
            }
        }

        public int SystemID
        {
            get { return m_SystemID; }
            set { m_SystemID = value; }
        }

        [System.Xml.Serialization.XmlIgnoreAttribute]
        public bool IsAvailable
        {
            get { return m_isAvailable; }
            set
            {
                m_isAvailable = value;
            }
        }

        [System.Xml.Serialization.XmlIgnoreAttribute]
        public int CurrentOverlayIndex
        {
            get { return m_currentOverlayIndex; }
            set { m_currentOverlayIndex = value; }
        }

        /// <summary>
        /// Writes the fields directly, so PropertyChanged is not triggered. CurrentOverlayIndex is
        /// not copied and starts at 0 in the copy.
        /// </summary>
        public object Clone()
        {
            SiteMap cloned_object = new SiteMap();
            cloned_object.m_desc = this.m_desc;
            cloned_object.m_fileName = this.m_fileName;
            cloned_object.m_isActive = this.m_isActive;
            cloned_object.m_isAvailable = this.IsAvailable;
            cloned_object.m_maxView = this.m_maxView;
            cloned_object.m_minView = this.m_minView;
            cloned_object.m_SystemID = this.m_SystemID;
            cloned_object.m_isDirty = false;
            return cloned_object;
        }
    }
}
