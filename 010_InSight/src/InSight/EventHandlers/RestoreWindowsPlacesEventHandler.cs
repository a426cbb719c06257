/*
 * Restores the application's saved window positions when the UI configuration group raises its
 * RestoreWindowsPlaces event. Events reach HandleDataEvent through a DataEventDispatcher bound to
 * the constructing thread's dispatcher at normal priority, and only client id 0 triggers the
 * restore.
 */
using InSight.EventGroups;
using P1Infrastructure.DataEvents;

using System.Windows;
using System.Windows.Threading;

namespace InSight.EventHandlers;

/// <summary>
/// Handles window position restore from settings via event system
/// </summary>
internal class RestoreWindowsPlacesEventHandler : IDataEventHandler
{
  private DataEventDispatcher _dataEventDispatcher;

  public RestoreWindowsPlacesEventHandler(UiConfigurationEventGroup uiConfigurationEventGroup)
  {
    _dataEventDispatcher = new DataEventDispatcher(this, Dispatcher.CurrentDispatcher, DispatcherPriority.Normal);

    uiConfigurationEventGroup.RestoreWindowsPlaces.Subscribe(_dataEventDispatcher, 0);
  }

  public void HandleDataEvent(int clientId, DataEventBase dataEvent)
  {
    if (clientId == 0)
    {
      ((IApplicationContext)Application.Current).RestoreWindowsPositions();
    }
  }
}
