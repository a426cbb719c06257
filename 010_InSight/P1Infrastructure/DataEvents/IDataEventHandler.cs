namespace P1Infrastructure.DataEvents;

/// <summary>Receives the data events it subscribed to, with the client id given at subscription.</summary>
public interface IDataEventHandler
{
    void HandleDataEvent(int clientId, DataEventBase dataEvent);
}
