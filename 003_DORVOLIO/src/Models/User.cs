/*
 * User profile with name, email, three string sequences for followers, technologies and
 * achievements, and an image stream with an UpdateImage flag.
 */
using System.Collections.Generic;
using System.IO;

namespace DORVOLIO.Models
{
    public class User
    {
        public string Username { get; set; }

        public string Email { get; set; }

        public IEnumerable<string> TopFollowers { get; set; }

        public IEnumerable<string> FavoriteTech { get; set; }

        public IEnumerable<string> Achievements { get; set; }

        public Stream Image { get; set; }

        public bool UpdateImage { get; set; }

    }
}
