/*
 * Gets the current user's name, serial and in-house flag from an admin data service and wraps them
 * in CredentialDetails. The first call goes out without a login prompt; on an authentication
 * failure it is retried once with prompting, when allowed and online. Each request runs
 * asynchronously under a configured timeout, and every failure becomes either
 * NotAuthenticatedException or a logged null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.DataService;
using BelreVo.Platform.DataServices;
using BelreVo.Utilities.Atlas;

namespace BelraFen
{
    class UserInfoService : IUserInfoService
    {
        /// <summary>
        /// Once set after a timeout with the service offline, every later request in the process
        /// fails at once; the code here never clears it.
        /// </summary>
        private static bool IsDisabledDueToBadTokenState;

        public CredentialDetails GetUserCredentials(bool promptToLogIn)
        {
            var userInfo = UserInfoFromFdsAdmin(promptToLogIn);
            if (userInfo != null)
            {
                return new CredentialDetails(userInfo.User, userInfo.Serial, userInfo.IsEmployee);
            }
            return null;
        }

        private static UserInfo UserInfoFromFdsAdmin(bool promptToLogin)
        {
            // With promptToLogin true, the first call runs without a prompt. A not-authenticated
            // failure while online sets this false and loops, so the second call prompts, and a
            // second failure rethrows. With promptToLogin false, or when offline, the first
            // failure rethrows.
            bool shouldBePrompted = true;
            while (true)
            {
                try
                {
                    if (IsDisabledDueToBadTokenState)
                    {
                        // Only NotAuthenticatedException is caught below, so this reaches the
                        // caller.
                        throw new ApplicationException(
                            "User info requests are disabled because of a DataDirect failure.  This is probably due to a fresh install.");
                    }

                    return MakeServiceCall(promptToLogIn: !shouldBePrompted);
                }
                catch (NotAuthenticatedException)
                {
                    if (promptToLogin && shouldBePrompted)
                    {
                        Log.Warn("User not authenticated.  Attempting to launch auth dialog.");
                        shouldBePrompted = false;
                        if (StandaloneUtilities.GetOnline())
                            continue;
                    }
                    throw;
                }
            }
        }

        private static UserInfo MakeServiceCall(bool promptToLogIn)
        {
            try
            {
                if (promptToLogIn) SystemEvents.OnServiceCallWithLogin("FdsAdmin request made with login enabled.");

                var binding = new AlvatecAdminService()
                {
                    ShouldPreventResync = !promptToLogIn
                };
                var validData = new TimeSpan(0);
                var timeoutSecs = Config.AlvatecAdminTimeout;
                // The token cancels the request after Config.AlvatecAdminTimeout seconds; Wait
                // then throws, and IsCancellationRequested tells a timeout from another failure.
                var cancelToken = new System.Threading.CancellationTokenSource(System.TimeSpan.FromSeconds(timeoutSecs));
                var fdsAdminTask = binding.GetUserInfoAsync(cancelToken.Token, validData);
                
                try
                {
                    fdsAdminTask.Wait();
                }
                catch (Exception)
                {
                    if (cancelToken.IsCancellationRequested)
                    {
                        // May set the disable flag and throw instead of the timeout exception;
                        // either way the outer catch converts it.
                        CheckDataServiceAvailability();
                        throw new ApplicationException($"Timed out after {timeoutSecs} seconds");
                    }
                    throw;
                }
                var info = fdsAdminTask.Result;
                Log.Info($"User:{info.User}, Serial:{info.Serial}, INHOUSE:{info.IsEmployee}");
                return info;
            }
            catch (Exception ex)
            {
                // Every failure lands here, including the timeout and bad-token exceptions above.
                // A combined message containing 483 becomes NotAuthenticatedException; anything
                // else is logged and yields null.
                var message = FdsAdminErrorMessages(ex);
                // 483 = not authenticated
                if (message.Contains("483"))
                {
                    throw new NotAuthenticatedException(message);
                }
                Log.Error(new Exception(FdsAdminErrorMessages(ex)));
                return null;
            }
        }

        private static void CheckDataServiceAvailability()
        {
            var authDialog = new AuthDialogClass() as IAuthDialog;
            var isOnline = authDialog.IsOnline();
            Log.Debug("Verifying DataService viability -- isOnline:" + isOnline);
            if (!isOnline)
            {
                IsDisabledDueToBadTokenState = true;
                throw new ApplicationException("Bad token state");
            }
        }

        /// <summary>
        /// Starts with a fixed lead-in, then appends each message from the exception tree except
        /// empty ones and the generic AggregateException text, joined by a period and two spaces.
        /// </summary>
        private static string FdsAdminErrorMessages(Exception ex)
        {
            Func<string, bool> IsValid = (message) => !string.IsNullOrEmpty(message) && !message.StartsWith("One or more errors occurred.");
            var exceptions = UnrollExceptions(ex);
            var messages = new List<string>() {
                "FdsAdmin request for user info failed"
            };
            messages.AddRange(exceptions.Where(e => IsValid(e.Message)).Select(e => e.Message));
            return String.Join(".  ", messages);
        }

        /// <summary>
        /// Depth first, outer exception before its inner ones. An AggregateException is flattened
        /// and its inner exceptions followed instead of InnerException, which would repeat the
        /// first of them.
        /// </summary>
        private static List<Exception> UnrollExceptions(Exception ex)
        {
            var exceptions = new List<Exception>();
            exceptions.Add(ex);
            if (ex is AggregateException)
            {
                foreach (var inner in (ex as AggregateException).Flatten().InnerExceptions)
                {
                    exceptions.AddRange(UnrollExceptions(inner));
                }
            } else if (ex.InnerException != null)
            {
                exceptions.AddRange(UnrollExceptions(ex.InnerException));
            }
            return exceptions;
        }
    }
}
