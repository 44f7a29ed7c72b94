/*
 * Members every workflow step exposes: state text, name and identifier, plus a call for cleanup
 * after the step.
 */
using System.Windows.Forms;

namespace Norlanor.Workflow
{
    public interface IStep
    {
        string State{
            get;
            set;
        }
        string StepName{
            get;
            set;
        }
        string StepID{
            get;
            set;
        }
        void PostStepCleanUp();
    }
}
