using DORVOLIO.Models;
using System.Collections.Generic;

namespace renvaRio.Services
{
    /// <summary>In-memory items of the app's sample data store, registered by App.</summary>
    public class MockDataStore
    {
        public List<Item> Items { get; } = new List<Item>();
    }

    /// <summary>This device's IP address; the platform project hands in the implementation.</summary>
    public interface IIPAddressManager
    {
        string GetIPAddress();
    }
}
