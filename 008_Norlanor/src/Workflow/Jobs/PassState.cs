/*
 * A headless job that, on Start, hands its configured CommonState text to SetState.
 */
using Norlanor.Util;

namespace Norlanor.Workflow.Jobs
{
	public class PassState : HeadlessJob
	{
		private string _commonState;
		public string CommonState
		{
			get { return _commonState; }
			set { _commonState = value; }
		}

		public override void Start()
		{
			SetState(_commonState);
		}
	}
}
