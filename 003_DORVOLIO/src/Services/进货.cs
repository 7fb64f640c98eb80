/*
 * Declares 进货 in DORVOLIO.Services as a public class with no members.
 */
using DORVOLIO.Models;

namespace DORVOLIO.Services
{
    public class 进货
    {
    }
}
