/*
 * Holds one measured attribute's settings (name, units, tolerance, target level, range type) and
 * its computed statistics (average and sample counts), and records whether any of them changed.
 * Every property setter goes through PropertyChanged, which raises the dirty flag, and only the
 * IsDirty setter lowers it again. ConversionFactor compares a coordinate system unit name with
 * this attribute's units, using localized unit names from CultureManager. Clone copies every value
 * through the setters and then clears the flag, so the copy starts clean.
 */
using System;
using System.Xml.Serialization;
using Norlanor;

namespace SiteFID_Monitor
{
    /// <summary>
    /// The attribute measured in the data collector.
    /// </summary>
    public class MeasuredAttribute : ICloneable
    {
        /// <summary>
        /// The pairs are reciprocals: 1 / 0.3048 ≈ 3.2808399 international feet per meter, and 3937
        /// / 1200 ≈ 3.2808333 US survey feet per meter.
        /// </summary>
        public const double FEET_PER_METER = 3.280839895;
		public const double METER_PER_FEET = 0.3048;
		public const double SURVEY_FEET_PER_METER = 3.2808333333357;
		public const double METER_PER_SURVEY_FEET = 1200.0 / 3937.0;

        // The following data points are calculated
        private double m_AverageValue;
        private int m_AverageSampleCount;
        private int m_IndividualSampleCount;
        private int m_EventSampleCount;

        // True if any data member is changed.
        private bool m_isDirty;
        private string m_AttributeName = "Methane";
        /// <summary>
        /// Read from CultureManager when the object is built, so the default unit text is in
        /// whatever culture is active then.
        /// </summary>
        private string m_Units = CultureManager.GetString("Units.PPM");
        private double m_ToleranceLimit = 0.02;
        private double m_TargetLevel = 0.1;
        private string m_DataRangeType = "";

        /// <summary>
        /// Friendly Name
        /// </summary>
        public string AttributeName
        {
            get { return m_AttributeName; }
            set
            {
                m_AttributeName = value;
                PropertyChanged();
            }
        }

        /// <summary>
        /// Units of data collection
        /// </summary>
        public string Units
        {
            get { return m_Units; }
            set
            {
                m_Units = value;
                PropertyChanged();
            }
        }

        /// <summary>
        /// Tolerance Limit for this attribute
        /// </summary>
        public double ToleranceLimit
        {
            get { return m_ToleranceLimit; }
            set
            {
                m_ToleranceLimit = value;
                PropertyChanged();
            }
        }

        /// <summary>
        /// Target level for this attribute
        /// </summary>
        public double TargetLevel
        {
            get { return m_TargetLevel; }
            // Like the other setters, this one calls PropertyChanged, so changing only
            // the target level sets IsDirty.
            set
            {
                m_TargetLevel = value;
                PropertyChanged();
            }
        }

        /// <summary>
        /// Data range type of this attribute
        /// </summary>
        public string DataRangeType
        {
            get { return m_DataRangeType; }
            set
            {
                m_DataRangeType = value;
                PropertyChanged();
            }
        }

        // Calculated fields
        public double AverageValue
        {
            get { return m_AverageValue; }
            set
            {
                m_AverageValue = value;
                PropertyChanged();
            }
        }

        public int AverageSampleCount
        {
            get { return m_AverageSampleCount; }
            set
            {
                m_AverageSampleCount = value;
                PropertyChanged();
            }
        }

        public int IndividualSampleCount
        {
            get { return m_IndividualSampleCount; }
            set
            {
                m_IndividualSampleCount = value;
                PropertyChanged();
            }
        }

        public int EventSampleCount
        {
            get { return m_EventSampleCount; }
            set
            {
                m_EventSampleCount = value;
                PropertyChanged();
            }
        }

        /// <summary>
        /// It does not compare old and new values, so assigning a property its current value still
        /// marks the object dirty.
        /// </summary>
        private void PropertyChanged()
        {
            m_isDirty = true;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public MeasuredAttribute()
        {
        }

        /// <summary>
        /// True if any data member is dirty.
        /// </summary>
        [XmlIgnore]
        public bool IsDirty
        {
            get { return m_isDirty; }
            // Public so callers can clear the flag; no setter in this class ever sets it back to
            // false.
            set { m_isDirty = value; }
        }

        /// <summary>
        /// Returns the factor that turns meters into this attribute's feet units. Example:
        /// coordinate system "meters" and units matching the localized US survey feet name gives
        /// 3.2808333333357, so 10 m becomes about 32.808. Any other combination, including a
        /// non-meter coordinate system, gives 1.
        /// </summary>
        internal double ConversionFactor(string coordinateSystemUnits)
        {
            try
            {
                // The comparison ignores case. A null argument compares unequal rather than
                // throwing, so it falls through to the default of 1.
                if (String.Compare(coordinateSystemUnits, "Meters", true) == 0)
                {
                    if (String.Compare(m_Units, CultureManager.GetString("Units.USSurveyFeet"), true) == 0)
                    {
                        return SURVEY_FEET_PER_METER;
                    }
                    else if (String.Compare(m_Units, CultureManager.GetString("Units.InternationalFeet"), true) == 0)
                    {
                        return FEET_PER_METER;
                    }
                }
            }
            catch (System.Exception)
            {
            }
            // Default is 1
            return 1;
        }

        /// <summary>
        /// Copies field by field into a new object. Strings are immutable and the other fields are
        /// value types, so the copy shares nothing that can change.
        /// </summary>
        public object Clone()
        {
            MeasuredAttribute cloned = null;
            cloned = new MeasuredAttribute();
            cloned.AttributeName = m_AttributeName;
            cloned.Units = m_Units;
            cloned.ToleranceLimit = m_ToleranceLimit;
            cloned.TargetLevel = m_TargetLevel;
            cloned.DataRangeType = m_DataRangeType;
            cloned.AverageValue = m_AverageValue;
            cloned.AverageSampleCount = m_AverageSampleCount;
            cloned.IndividualSampleCount = m_IndividualSampleCount;
            cloned.EventSampleCount = m_EventSampleCount;
            // The setters above each set the copy's dirty flag, so without this reset every clone
            // would report changes it never had.
            cloned.IsDirty = false;
            return cloned;
        }
    }
}
