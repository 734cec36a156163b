/*
 * Answers a MediatR request by showing the code editor modally for the current Word document, and
 * serialises the user's edits when they confirm; the returned task is already complete.
 */
using System.Threading;
using System.Threading.Tasks;

using ElriZa.Robin.CodeEditor;
using ElriZa.Services.Communication;

using MediatR;

namespace ElriZa.Robin.Communication
{
  public class LaunchCodeEditorViewHandler : IRequestHandler<LaunchCodeEditorViewRequest, string>
  {
    public Task<string> Handle(LaunchCodeEditorViewRequest request, CancellationToken cancellationToken)
    {
      var input = request.LEAPFunction;
      var codeView = new CodeEditorView(
          new CodeEditorContext()
          {
            CurrentDocument = request.CurrentWordDocument, ContentDevelopmentEnabled = request.ContentDevelopmentEnabled
          }, input);
      codeView.Topmost = false;
      // ShowDialog blocks until the window closes, so the view model read below holds the final
      // state.
      codeView.ShowDialog();
      string response = null;
      var vm = (CodeEditorViewModel)codeView.DataContext;
      // Cancelling or closing without a result leaves the response null.
      if (vm.DialogResult.HasValue)
      {
        if (vm.DialogResult.Value)
        {
          response = InternalCommunicator.WriteResponse(new LaunchCodeEditorViewResponse
          {
            IsModified = vm.IsModified,
            ChangesRequireRecalculation = vm.ChangesRequireRecalculation,
            LEAPFunction = vm.SelectedItem,
          }, request.CurrentWordDocument.UserId);
        }
      }
      return Task.FromResult(response);
    }
  }
}
