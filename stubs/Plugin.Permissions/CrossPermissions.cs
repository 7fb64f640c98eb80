// Stand-in for the Plugin.Permissions package, which no registry here serves: on the desktop host
// every permission is granted, unless the person running the host sets RENVARIO_PERMISSIONS=denied
// (read at each call), which denies them all. Opening the app settings only says so on the console.
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Plugin.Permissions.Abstractions;

namespace Plugin.Permissions
{
    public sealed class CrossPermissions
    {
        public static CrossPermissions Current { get; } = new CrossPermissions();

        CrossPermissions()
        {
        }

        public Task<PermissionStatus> CheckPermissionStatusAsync(Permission permission) => Task.FromResult(Given());

        public Task<Dictionary<Permission, PermissionStatus>> RequestPermissionsAsync(params Permission[] permissions)
        {
            var status = Given();
            var results = new Dictionary<Permission, PermissionStatus>();
            foreach (var permission in permissions)
                results[permission] = status;
            return Task.FromResult(results);
        }

        public void OpenAppSettings() => Console.WriteLine("[Permissions] would open this app's page in the system settings");

        static PermissionStatus Given() =>
            string.Equals(Environment.GetEnvironmentVariable("RENVARIO_PERMISSIONS")?.Trim(), "denied", StringComparison.OrdinalIgnoreCase)
                ? PermissionStatus.Denied
                : PermissionStatus.Granted;
    }
}

namespace Plugin.Permissions.Abstractions
{
    public enum Permission
    {
        Camera,
        Storage,
    }

    public enum PermissionStatus
    {
        Denied,
        Granted,
    }
}
