/*
 * Shows exception dialogs. Six public entry points fix the icon and whether the error counts as
 * expected, and all of them funnel into ShowMessageBox. On a separate STA thread it asks
 * ShouldShowMessageBox whether the current error handling mode allows a box, picks a message when
 * none is given, and shows it. The mode is resolved from the feature list service on each call and
 * falls back to showing only expected errors. Holding Ctrl as the first box closes opens a second
 * box with the full exception text and its Data entries.
 */
using ElriZa.Services.Contracts;
using System;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Input;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.DI;
using ValbeLio.Api;

namespace ElriZa.Services.Utils
{
    public static class ErrorHandlerUtils
    {
        private const string LeapCaption = "LEAP";
        private const string ApplicationBusyMessage = "The message filter indicated that the application is busy.";
        private const string ThreadAbortedMessage = "Thread was being aborted";

        /// <summary>
        /// A message containing either substring never produces a box in any mode; the match uses
        /// Contains, so it is case-sensitive and can match anywhere in the message.
        /// </summary>
        private static readonly string[] IgnoredExceptions = { ApplicationBusyMessage, ThreadAbortedMessage };

        /// <summary>
        /// The Unexpected variants pass expected = false, so in the default mode they show nothing;
        /// only ShowAllErrors lets them through.
        /// </summary>
        public static void ShowUnexpectedInfo(Exception exception, string caption = LeapCaption, string message = "")
        {
            ShowMessageBox(exception, caption, (int)MessageBoxImage.Information, false, message);
        }

        public static void ShowExpectedInfo(Exception exception, string caption = LeapCaption, string message = "")
        {
            ShowMessageBox(exception, caption, (int)MessageBoxImage.Information, true, message);
        }

        public static void ShowUnexpectedWarning(Exception exception, string caption = LeapCaption, string message = "")
        {
            ShowMessageBox(exception, caption, (int)MessageBoxImage.Warning, false, message);
        }

        public static void ShowExpectedWarning(Exception exception, string caption = LeapCaption, string message = "")
        {
            ShowMessageBox(exception, caption, (int)MessageBoxImage.Warning, true, message);
        }

        public static void ShowUnexpectedError(Exception exception, string caption = LeapCaption, string message = "")
        {
            ShowMessageBox(exception, caption, (int)MessageBoxImage.Error, false, message);
        }

        public static void ShowExpectedError(Exception exception, string caption = LeapCaption, string message = "")
        {
            ShowMessageBox(exception, caption, (int)MessageBoxImage.Error, true, message);
        }

        /// <summary>
        /// The dialog runs on a new STA thread because WPF MessageBox needs STA; Join blocks the
        /// caller until the user closes it. The icon travels as its number and the boxes are shown
        /// by a method of their own, so that no WPF type is loaded unless a box is shown.
        /// </summary>
        private static void ShowMessageBox(Exception exception, string caption, int icon, bool expected, string message)
        {
            var thread = new Thread(() =>
            {
                // The mode check runs on the dialog thread, so a suppressed error still costs one
                // thread start and join.
                if (ShouldShowMessageBox(exception, expected))
                {
                    // A caller-supplied message wins; otherwise a CalcEngineException gets a fixed
                    // user-facing text and any other exception is parsed by ExceptionUtils.
                    if (string.IsNullOrWhiteSpace(message))
                    {
                        message = exception is CalcEngineException calcEngineException ? GetCalcEngineExceptionMessage(calcEngineException) : ExceptionUtils.ParseExceptionMessage(exception);
                    }

                    try
                    {
                        ShowBoxes(exception, caption, icon, message);
                    }
                    catch (Exception boxException) when (boxException is TypeLoadException || boxException is System.IO.FileNotFoundException)
                    {
                        // Where WPF is absent (Mono) no box can be shown: the message goes to the trace instead.
                        System.Diagnostics.Trace.WriteLine($"{caption}: {message}");
                    }
                }
            });

            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            thread.Join();
        }

        private static void ShowBoxes(Exception exception, string caption, int iconNumber, string message)
        {
            var icon = (MessageBoxImage)iconNumber;
            // The first box always uses the fixed LeapCaption; the caption argument only reaches
            // the expanded second box.
            MessageBox.Show(message, LeapCaption, MessageBoxButton.OK, icon);

            // The keyboard is read after the first box has closed, because Show blocks, so Ctrl
            // must be held when dismissing it.
            if (Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl))
            {
                message = GetExpandedMessage(exception);
                MessageBox.Show(message, caption, MessageBoxButton.OK, icon);
            }
        }

        /// <summary>
        /// Resolved on every read, so a change in the feature list applies to the next dialog; if
        /// resolving fails, the default OnlyShowExpectedErrors is used.
        /// </summary>
        private static ErrorHandlingMode ErrorHandlingMode
        {
            get
            {
                var errorHandlingMode = ErrorHandlingMode.OnlyShowExpectedErrors;
                try
                {
                    errorHandlingMode = ServiceLocator.Resolve<IFeatureListService>().ErrorHandlingMode;
                }
                catch{}

                return errorHandlingMode;
            }
        }

        /// <summary>
        /// For an expected error with the message "Disk full", OnlyShowExpectedErrors and
        /// ShowAllErrors show it and ShutUpHostApplication does not; a mode value not listed here
        /// yields false.
        /// </summary>
        private static bool ShouldShowMessageBox(Exception exception, bool expected)
        {
            var show = false;
            switch (ErrorHandlingMode)
            {
                case ErrorHandlingMode.ShutUpHostApplication:
                    show = false;
                    break;
                case ErrorHandlingMode.OnlyShowExpectedErrors:
                    show = expected && !IgnoredExceptions.Any(ignoredExceptionMessage => exception.Message.Contains(ignoredExceptionMessage));
                    break;
                case ErrorHandlingMode.ShowAllErrors:
                    show = !IgnoredExceptions.Any(ignoredExceptionMessage => exception.Message.Contains(ignoredExceptionMessage));
                    break;
            }

            return show;
        }

        /// <summary>
        /// Matches the exception message exactly, so any other wording falls to the generic text; a
        /// timeout gets the not-running text only when none of the host processes is running in
        /// this session.
        /// </summary>
        private static string GetCalcEngineExceptionMessage(CalcEngineException ex)
        {
            if (ex.Message.Equals("Session not found"))
            {
                return "Your current session has expired. Please save and close the document and open again.";
            }
            if (ex.Message.Equals("The operation has timed out."))
            {
                return ApplicationRunningUtils.IsHostApplicationRunning() is false
                    ? "LEAP is not running." + Environment.NewLine + Environment.NewLine + "Please start LEAP and try again."
                    : "An error occured. Please try again.";
            }

            return "An error occured. Please try again.";
        }

        /// <summary>
        /// AddAdditionalInfo runs first so anything it adds to exception.Data is listed; each Data
        /// entry is appended as "key: value" on its own line under an Additional Information
        /// heading.
        /// </summary>
        private static string GetExpandedMessage(Exception exception)
        {
            ExceptionUtils.AddAdditionalInfo(exception);

            var message = exception.ToString();
            if (exception.Data.Count > 0)
            {
                message += "\n\nAdditional Information";
                foreach (var entryKey in exception.Data.Keys)
                {
                    message += string.Format("\n{0}: {1}", entryKey, exception.Data[entryKey]);
                }
            }

            return message;
        }
    }
}
