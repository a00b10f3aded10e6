/*
 * Bit flags that choose which lists GetCollaborateUsersAsync returns. The values combine, and None
 * requests nothing.
 */
using System;

namespace Elnerex.Cloud
{
    [Flags] public enum CollaborateUserType
    {
        None                 = 0,
        Senders              = 1,
        Recipients           = 2,
        SendersAndRecipients = Senders | Recipients
    }
}
