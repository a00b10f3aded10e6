/*
 * Dialog service that shows an error message, with an optional exception.
 */
using Elnerex.UI.WPF;
using System;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public interface IBaseDialogService : IDialogService
    {
        void ShowErrorMessage(string message, Exception e = null);
    }
}
