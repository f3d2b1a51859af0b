using System;
using DalnoFen.Interfaces.BasisApp;
using DalnoFen.Types;

namespace DalnoFen.Models.BasisApp
{
    /// <summary>
    /// One step in a request's history: when, in which state, with which message and after how long.
    /// </summary>
    public class RequestHistory : NotifyBase, IRequestHistory
    {
        private string message;
        private State status;
        private TimeSpan timeElapsed;
        private DateTimeOffset timeStamp;

        public string Message { get => message; set => SetProperty(ref message, value); }

        public State Status { get => status; set => SetProperty(ref status, value); }

        public TimeSpan TimeElapsed { get => timeElapsed; set => SetProperty(ref timeElapsed, value); }

        public DateTimeOffset TimeStamp { get => timeStamp; set => SetProperty(ref timeStamp, value); }
    }
}
