/*
 * Job that, when started, sets one named property on a target object to a configured value.
 * TargetObject, PropertyName and NewValue must all be assigned before Start is called. Start
 * passes them to PropertyUtil.SetPropertyValue and sets the state to Done or Fail according to its
 * boolean result.
 */
using Norlanor.Util;

namespace Norlanor.Workflow.Jobs
{
    public class PropertySetter : HeadlessJob
    {
        #region " PUBLIC PROPERTIES "
        private object m_targetObject;
        public object TargetObject
        {
            get { return m_targetObject; }
            set { m_targetObject = value; }
        }

        private string m_propertyName;
        public string PropertyName
        {
            get { return m_propertyName; }
            set { m_propertyName = value; }
        }

        private object m_newValue;
        public object NewValue
        {
            get { return m_newValue; }
            set { m_newValue = value; }
        }
        #endregion

        #region " OVERRIDES "
        public override void Start()
        {
            // Use PropertyUtil to set the property on the object.

            if (PropertyUtil.SetPropertyValue(
                this.m_targetObject,
                this.m_propertyName,
                this.m_newValue))
            {
                SetState("Done");
            }
            else
            {
                // Failure is reported only through the state; no exception is raised here.
                SetState("Fail");
            }
        }
        #endregion
    }
}
