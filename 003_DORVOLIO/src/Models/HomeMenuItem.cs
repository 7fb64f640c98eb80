namespace DORVOLIO.Models
{
    public enum MenuItemType
    {
        Browse,
        Search,
        Orders,
        Products,
        Clients,
        Report,
        Config,
        Login,
        About,
        Tools
    }
    public class HomeMenuItem
    {
        public MenuItemType Id { get; set; }

        public string Title { get; set; }
    }
}
