/*
 * The licence server's answer to an activation, as LicenseUi.ActivateKey reads it. It is nested in
 * Online (callers write Online.LicenseReply); Online itself is declared partial so its stand-in
 * body can live elsewhere.
 */
using System;

namespace Zenretra.Core
{
    public static partial class Online
    {
        public class LicenseReply
        {
            /// <summary>
            /// The server answered. Writable: ActivateKey clears it for a refusal that does not
            /// revoke, and then activates offline.
            /// </summary>
            public bool Reached;
            public bool Ok;
            /// <summary>
            /// The key is refused for good; ActivateKey stops with Message.
            /// </summary>
            public bool Revoke;
            public string Message = string.Empty;
            public DateTime Expires;
        }
    }
}
