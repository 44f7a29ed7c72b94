/*
 * A workflow step that is started explicitly and reports completion through JobDone.
 */
namespace Norlanor.Workflow
{
    public interface IJob:IStep
    {
        event StepDoneHandler JobDone;
        void Start();
    }
}
