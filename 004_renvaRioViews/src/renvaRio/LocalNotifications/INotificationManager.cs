namespace renvaRio.LocalNotifications
{
    /// <summary>Local notifications; the platform project hands in the implementation.</summary>
    public interface INotificationManager
    {
        void Initialize();
    }
}
