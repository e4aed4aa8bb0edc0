using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;

namespace Ralbevio.AppLife.Update.MakeUpdate.Tasks
{
    internal enum BackgroundTaskState
    {
        NotStarted,
        Running,
        Completed,
        Failed,
        Canceled
    }

    /// <summary>One step of a build. A task that throws has failed; its exception is its <see cref="Error"/>.</summary>
    internal abstract class BackgroundTask
    {
        private readonly StringBuilder mLog = new();

        protected BackgroundTask(string name)
        {
            Name = name;
        }

        internal event EventHandler<SubTaskEventArgs> SubTaskStarting;

        internal event EventHandler<SubTaskEventArgs> SubTaskFinished;

        internal string Name { get; }

        /// <summary>The lines the task wrote to its logger.</summary>
        internal string Log
        {
            get
            {
                lock (mLog)
                {
                    return mLog.ToString();
                }
            }
        }

        internal BackgroundTaskState State { get; private set; }

        internal Exception Error { get; private set; }

        /// <summary>When true, the build stops if the task fails.</summary>
        internal bool IsCritical { get; set; } = true;

        /// <summary>When true, the task's output lines are highlighted.</summary>
        internal bool Highlight { get; set; }

        /// <summary>Runs the task to its end on a thread of <paramref name="threadManager"/>; true when it succeeded.</summary>
        internal bool PerformNonInteractive(BackgroundThreadManager threadManager, UpdateProject project, Dictionary<object, object?> taskData, BackgroundTaskLogger logger)
        {
            State = BackgroundTaskState.Running;
            logger.Task = this;
            threadManager.Run(() =>
            {
                try
                {
                    perform(project, taskData, logger);
                    State = BackgroundTaskState.Completed;
                }
                catch (Exception ex)
                {
                    Error = ex;
                    State = BackgroundTaskState.Failed;
                }
            });
            return State == BackgroundTaskState.Completed;
        }

        internal void AppendLog(string line)
        {
            lock (mLog)
            {
                mLog.AppendLine(line);
            }
        }

        protected abstract void perform(UpdateProject project, Dictionary<object, object?> taskData, BackgroundTaskLogger logger);
    }

    /// <summary>Runs the tasks' work on background threads.</summary>
    internal class BackgroundThreadManager
    {
        /// <summary>Runs <paramref name="work"/> on a background thread and waits for it to end.</summary>
        internal void Run(ThreadStart work)
        {
            Thread thread = new(work) { IsBackground = true };
            thread.Start();
            thread.Join();
        }
    }

    /// <summary>Takes the output lines of the running task: each goes into the task's log and is raised as <see cref="LineWritten"/>.</summary>
    internal class BackgroundTaskLogger
    {
        internal BackgroundTaskLogger(BackgroundTask task)
        {
            Task = task;
        }

        internal event EventHandler<WriteOutputTextEventArgs> LineWritten;

        /// <summary>The task whose log takes the lines.</summary>
        internal BackgroundTask Task { get; set; }

        internal void WriteLine(string message)
        {
            lock (this)
            {
                Task?.AppendLog(message);
                LineWritten?.Invoke(this, new WriteOutputTextEventArgs(message));
            }
        }
    }

    internal class WriteOutputTextEventArgs : EventArgs
    {
        internal WriteOutputTextEventArgs(string message)
        {
            Message = message;
        }

        internal string Message { get; }
    }

    internal class SubTaskEventArgs : EventArgs
    {
        internal SubTaskEventArgs(BackgroundTask parentTask, BackgroundTask subTask)
        {
            ParentTask = parentTask;
            SubTask = subTask;
        }

        internal BackgroundTask ParentTask { get; }

        internal BackgroundTask SubTask { get; }
    }
}
