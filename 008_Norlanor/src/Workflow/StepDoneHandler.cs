/*
 * Callback signature that receives the workflow step that has just finished.
 */
namespace Norlanor.Workflow
{
    public delegate void StepDoneHandler(IStep step);
}
