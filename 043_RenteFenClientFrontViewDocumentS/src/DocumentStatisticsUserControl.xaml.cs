/*
 * User control that fetches document statistics when it becomes visible and shows them with a
 * status message. One CancellationTokenSource, held in a dependency property, marks a fetch in
 * flight and blocks a second one. LoadContextAsync cancels that fetch, clears the data and swaps
 * in a fresh Config so cached login and settings are reread, then starts again. Each fetch reads
 * the application name, asks the repository for statistics, may rescale sizes to bytes and reports
 * outcomes through Message text; a cancelled fetch never changes the display.
 */
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using Leap.Common.Dashboard.Models;
using NLog;
using RenteFen.Client.Common.Errors;
using RenteFen.Client.FrontView.DocumentStatistics.Configuration;
using RenteFen.Client.FrontView.DocumentStatistics.Repositories;

namespace RenteFen.Client.FrontView.DocumentStatistics {
  public partial class DocumentStatisticsUserControl : UserControl {
    public static readonly DependencyProperty DocumentStatisticsProperty =
      DependencyProperty.Register(
        nameof(DocumentStatistics),
        typeof(DashboardDocumentStatistics),
        typeof(DocumentStatisticsUserControl));

    public DashboardDocumentStatistics DocumentStatistics { get => (DashboardDocumentStatistics)GetValue(DocumentStatisticsProperty); set => SetValue(DocumentStatisticsProperty, value); }

    public static readonly DependencyProperty GetDocumentStatisticsCancellationTokenSourceProperty =
      DependencyProperty.Register(
        nameof(GetDocumentStatisticsCancellationTokenSource),
        typeof(CancellationTokenSource),
        typeof(DocumentStatisticsUserControl));

    public CancellationTokenSource GetDocumentStatisticsCancellationTokenSource {
      get => (CancellationTokenSource)GetValue(GetDocumentStatisticsCancellationTokenSourceProperty);
      set => SetValue(GetDocumentStatisticsCancellationTokenSourceProperty, value);
    }

    private Config _config = new Config();
    private readonly IDashboardRepository _dashboardRepository = new DashboardRepository();
    private readonly ILogger _log = LogManager.GetCurrentClassLogger();

    public DocumentStatisticsUserControl() {
      InitializeComponent();
      DataContext = this;
    }

    public async Task LoadContextAsync() {
      // Cancelling and clearing first lets the guard in GetDocumentStatisticsAsync pass, and turns
      // the old fetch's remaining UI updates into no-ops.
      if (GetDocumentStatisticsCancellationTokenSource != null) {
        GetDocumentStatisticsCancellationTokenSource.Cancel();
        GetDocumentStatisticsCancellationTokenSource = null;
      }

      DocumentStatistics = null;
      _config = new Config();
      await GetDocumentStatisticsAsync();
    }

    /// <summary>
    /// Runs on every visibility change, including hiding; the IsVisible check in
    /// GetDocumentStatisticsAsync makes the hide case a no-op.
    /// </summary>
    private async void DocumentStatisticsUserControl_OnIsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e) {
      await GetDocumentStatisticsAsync();
    }

    private async Task GetDocumentStatisticsAsync() {
      if (!IsVisible || GetDocumentStatisticsCancellationTokenSource != null) {
        return;
      }

      // Local copies pin this fetch to the Config and token source current at its start, so a
      // later LoadContextAsync that swaps them does not redirect it.
      var config = _config;
      var cancellationTokenSource = new CancellationTokenSource();
      // Set before the first await, so a visibility change during the name lookup already sees a
      // fetch in flight.
      GetDocumentStatisticsCancellationTokenSource = cancellationTokenSource;
      // Called outside the try because the helper never throws; on failure it logs and returns a
      // fallback name.
      var applicationName = await GetApplicationNameAsync(config, cancellationTokenSource.Token);

      try {
        SetMessage(applicationName + " IS GATHERING STATISTICS", cancellationTokenSource.Token);
        var documentStatistics = await _dashboardRepository.GetDocumentStatisticsAsync(config, cancellationTokenSource.Token);
        // If every kilobyte-sized month is under 1 KB, all months switch to bytes so bars are not
        // all near zero. Skipped when no month is in kilobytes.
        if (documentStatistics.MonthlySummaries.Any(s => s.SizeUnit == DashboardDocumentSizeUnit.Kilobyte)
            && documentStatistics.MonthlySummaries.Where(s => s.SizeUnit == DashboardDocumentSizeUnit.Kilobyte).Max(s => s.TotalSize) < 1) {
          foreach (var summaryMonthly in documentStatistics.MonthlySummaries) {
            summaryMonthly.ConvertToSizeUnit(DashboardDocumentSizeUnit.Byte);
          }
        }

        SetDocumentStatistics(documentStatistics, cancellationTokenSource.Token);
        SetMessage(applicationName + " STORAGE", cancellationTokenSource.Token);
      } catch (TaskCanceledException) {
        // do nothing
      } catch (UserDataNotFoundException exception) {
        _log.Error(exception);
        SetMessage(applicationName + " USER NOT FOUND", cancellationTokenSource.Token);
      } catch (TimeoutException exception) {
        _log.Error(exception);
        SetMessage(applicationName + " REQUEST TIME OUT", cancellationTokenSource.Token);
      } catch (Exception exception) {
        _log.Error(exception);
        SetMessage(applicationName + " STATISTICS NOT RETRIEVABLE", cancellationTokenSource.Token);
      } finally {
        // Only the fetch that still owns the property clears it. After LoadContextAsync the
        // property may belong to a newer fetch, which must keep its guard.
        if (GetDocumentStatisticsCancellationTokenSource == cancellationTokenSource) {
          GetDocumentStatisticsCancellationTokenSource = null;
        }

        cancellationTokenSource.Dispose();
      }
    }

    private async Task<string> GetApplicationNameAsync(Config config, CancellationToken cancellationToken) {
      try {
        return await config.GetApplicationNameAsync(cancellationToken);
      } catch (Exception exception) {
        _log.Error(exception);
        return "LEAP";
      }
    }

    private void SetDocumentStatistics(DashboardDocumentStatistics documentStatistics, CancellationToken cancellationToken) {
      // Throws when cancelled so a superseded fetch cannot overwrite statistics that a newer load
      // has cleared or set.
      cancellationToken.ThrowIfCancellationRequested();
      DocumentStatistics = documentStatistics;
    }

    private void SetMessage(string message, CancellationToken cancellationToken) {
      // Silently skips updates from a cancelled fetch, leaving the newer fetch's message in place.
      if (cancellationToken.IsCancellationRequested) {
        return;
      }

      Message.Text = message;
    }
  }
}
