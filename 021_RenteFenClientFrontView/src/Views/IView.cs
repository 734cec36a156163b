/*
 * Contract for a view that can be shown, hidden, or start a closing countdown.
 */
namespace RenteFen.Client.FrontView.Views
{
    interface IView
    {
        void ShowView();
        void HideView();
        void StartClosingCountDown();
    }
}
