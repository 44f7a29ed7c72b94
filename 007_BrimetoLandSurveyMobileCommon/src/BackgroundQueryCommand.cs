using System;
using Brimeto.LandSurveyMobile.Common;
using System.Threading;
using System.Runtime.CompilerServices;

namespace Brimeto.LandSurveyMobile.Common
{
    public class BackgroundQueryCommand
    {
        /// <summary>
        /// This lock serializes start, cancel and completion, so a completion cannot fire after
        /// Cancel has cleared the handlers.
        /// </summary>
        private object commandLock = new object();

        public QueryCommand Command { get; set; }

        private EventHandler<QueryEventArgs> querydoneHandler;

        public event EventHandler<QueryEventArgs> CommandProgressEvent
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                querydoneHandler += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                querydoneHandler -= value;
            }
        }
        
        public BackgroundQueryCommand(QueryCommand command)
        {
            Command = command;
        }
        

        /// <summary>
        ///  Starts running the command in a background thread.
        /// </summary>
        public void Start()
        {
            lock (commandLock)
            {
                if (querydoneHandler != null)
                {
                    querydoneHandler(this, new QueryEventArgs(QueryEventArgs.StateEnum.Started, QueryResult.Empty));
                }

                // The command object is passed as the work item state. Replacing Command later
                // does not affect a run that is already queued.
                ThreadPool.QueueUserWorkItem(new WaitCallback(BackgroundQuery), Command);
            }
        }

        /// <summary>
        /// Cancels background running query - if running
        /// </summary>
        public void Cancel()
        {
            lock (commandLock)
            {
                if (querydoneHandler != null)
                {
                    querydoneHandler(this, new QueryEventArgs(QueryEventArgs.StateEnum.Cancelled, QueryResult.Empty));
                }

                // Clearing the handlers is how cancellation takes effect. The background work
                // still runs to the end, but its Complete event is dropped.
                querydoneHandler = null;
            }
        }

        private void BackgroundQuery(object stateInfo)
        {
            try
            {
                QueryCommand command = (QueryCommand)stateInfo;

                // The command runs outside the lock so that Cancel is not blocked while the query
                // executes.
                command.Start();

                // This command with either call the complete query event, or ignore it. Then clean it up.
                RaiseQueryDone(new QueryEventArgs(QueryEventArgs.StateEnum.Complete, command.Result));
            }
            catch (Exception ex)
            {
                // Exceptions from the command or from a handler are logged, and subscribers
                // get a Cancelled event on failure before the handlers are cleared.
                LoggingClient.Log(Severity.Error, ex.Message);

                try
                {
                    RaiseQueryDone(new QueryEventArgs(QueryEventArgs.StateEnum.Cancelled, QueryResult.Empty));
                }
                catch (Exception handlerEx)
                {
                    LoggingClient.Log(Severity.Error, handlerEx.Message);
                }
            }
            
        }

        /// <summary>
        /// Raises the query's end once: the handlers are cleared before it is raised, so a second
        /// Start raises no events unless subscribers are added again, and a handler that throws on
        /// Complete is not sent a Cancelled as well.
        /// </summary>
        private void RaiseQueryDone(QueryEventArgs args)
        {
            lock (commandLock)
            {
                EventHandler<QueryEventArgs> handler = querydoneHandler;
                querydoneHandler = null;
                if (handler != null)
                {
                    handler(this, args);
                }
            }
        }



    }
}
