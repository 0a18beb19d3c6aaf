/*
 * STAND-IN. The licence and update server that BRANOLIO talks to cannot be had here, and no
 * address of it is in the code, so this class takes its place: it refuses every product key
 * (Reached, not Ok, Revoke, with a message), finds no update, and cannot download one. Nothing
 * in it activates a key or opens a network connection. Replace this file with the real client.
 */
using System;

namespace Zenretra.Core
{
    public static partial class Online
    {
        const string NoServer = "The licence server is not available - the key was not accepted.";

        /// <summary>
        /// Always a refusal that revokes, so LicenseUi.ActivateKey stops with the message and
        /// never falls through to offline activation. Never null, never throws.
        /// </summary>
        public static LicenseReply Activate(string key)
        {
            return new LicenseReply { Reached = true, Ok = false, Revoke = true, Message = NoServer };
        }

        /// <summary>
        /// Called at start-up; with no server there is nothing to check and no update to find.
        /// </summary>
        public static void BackgroundChecks() { }

        /// <summary>
        /// Always null: no update.
        /// </summary>
        public static UpdateInfo PendingUpdate { get { return null; } }

        /// <summary>
        /// Raised when the online state changes; the stand-in never changes, so handlers are not
        /// kept.
        /// </summary>
        public static event Action Changed { add { } remove { } }

        public static string Download(UpdateInfo u, Action<int> progress)
        {
            throw new InvalidOperationException("The update server is not available.");
        }
    }
}
