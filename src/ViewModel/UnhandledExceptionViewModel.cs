/*
 * Backs an error dialog for one exception: it shows the message and the full exception text, takes
 * a user comment, and sends a report once through ErrorReportService. SendReportAsync drives the
 * state. IsSending and HasSendResult change around the awaited call, and CanSend is derived from
 * IsSending, SendSucceeded and the presence of an exception. The setters of IsSending and
 * SendSucceeded announce CanSend whenever they change, so the send button's state follows.
 */
using System;
using System.Threading.Tasks;
using Aufgaben.Base;
using Aufgaben.Classes;
using Aufgaben.Model;
using LiteDB;

namespace Aufgaben.ViewModel
{
    public class UnhandledExceptionViewModel : ViewModelBase
    {
        private readonly ErrorReportService _reportService = new ErrorReportService();
        private readonly Exception? _exception;
        private readonly string _installationId;

        // Anzeigewerte (z.B. für Label-ContentPresenters)
        private string _errorDetails = "";

        private string _errorTitle = "";
        private bool _hasSendResult;
        private bool _isSending;
        private bool _sendSucceeded;
        private string _userComment = "";
        private string _sendStatusMessage = "";

        // Konstruktor für Designer
        public UnhandledExceptionViewModel()
        {
            // With no exception, CanSend and HasException stay false for this instance.
            _installationId = "designer";
        }

        /// <summary>
        /// A null exception leaves title and details empty; CanSend and HasException stay false.
        /// </summary>
        public UnhandledExceptionViewModel(Exception? exception, string installationId)
        {
            // The fields are assigned directly instead of through the properties, so no change
            // notifications fire during construction.
            _exception = exception;
            _installationId = installationId;

            // Setzt einen „kurzen“ Titel – z.B. die Exception-Message
            _errorTitle = exception?.Message ?? "";

            // Kompletter Stacktrace
            _errorDetails = exception?.ToString() ?? "";
        }

        public string ErrorDetails
        {
            get => _errorDetails;
            set => SetProperty(ref _errorDetails, value);
        }

        public string ErrorTitle
        {
            get => _errorTitle;
            set => SetProperty(ref _errorTitle, value);
        }

        public string? UserComment
        {
            get => _userComment;
            set => SetProperty(ref _userComment, value);
        }

        public bool IsSending
        {
            get => _isSending;
            set
            {
                // SetProperty reports whether the value changed, so CanSend is announced only on a
                // real change.
                if (SetProperty(ref _isSending, value))
                    OnPropertyChanged(nameof(CanSend));
            }
        }

        // Anzeige-Text nach dem Senden (Erfolg/Fehlertext)
        public string SendStatusMessage
        {
            get => _sendStatusMessage;
            set => SetProperty(ref _sendStatusMessage, value);
        }

        public bool SendSucceeded
        {
            get => _sendSucceeded;
            set
            {
                if (SetProperty(ref _sendSucceeded, value))
                    OnPropertyChanged(nameof(CanSend));
            }
        }


        public bool HasSendResult
        {
            get => _hasSendResult;
            set => SetProperty(ref _hasSendResult, value);
        }

        // Senden nur sinnvoll, wenn Exception existiert
        public bool CanSend => !IsSending && !_sendSucceeded && _exception != null;

        public bool HasException => _exception is not null;

        public async Task SendReportAsync()
        {
            // This guard makes repeated calls harmless. A call made while a send is in flight, or
            // after a successful send, returns without sending, while a retry after a failed send
            // is allowed.
            if (_exception is null || IsSending || _sendSucceeded)
            {
                return;
            }

            IsSending = true;
            // Clears the earlier result so that a failed previous attempt no longer counts as
            // current while the new send runs.
            HasSendResult = false;
            try
            {
                // If the service throws, the finally block still resets IsSending, the exception
                // propagates, and HasSendResult stays false.
                var (success, message) =
                    await _reportService.SendReportAsync(_exception, UserComment, _installationId);

                SendSucceeded = success;
                SendStatusMessage = message;
                HasSendResult = true;
            }
            finally
            {
                // Runs last, so CanSend is announced again after SendSucceeded already holds the
                // final value.
                IsSending = false;
            }
        }
    }
}
