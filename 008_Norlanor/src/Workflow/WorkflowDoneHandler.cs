/*
 * Callback signature that receives the workflow that has finished.
 */
namespace Norlanor.Workflow
{
    public delegate void WorkflowDoneHandler(Workflow workflow);
}
