using System;

namespace Brimeto.LandSurveyMobile.Common
{
    /// <summary>
    /// The login details handed to a LoginStateHandler: the new login state.
    /// </summary>
    public class LoginEventArgs : EventArgs
    {
        private readonly LoginState _state;

        public LoginEventArgs(LoginState state)
        {
            _state = state;
        }

        public LoginState State
        {
            get { return _state; }
        }
    }
}
