/*
 * Menu entry that pairs a display Title with a MenuItemType value. The enum has fourteen values,
 * among them Testa and Testb.
 */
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
        Tools,
        Home,
        Profile,
        Testa,
        Testb
    }
    public class HomeMenuItem
    {
        public MenuItemType Id { get; set; }

        public string Title { get; set; }
    }
}
