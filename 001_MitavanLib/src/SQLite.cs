/*
 * Declares an empty internal class in the library namespace.
 */
namespace Mitavan.Lib
{
    internal class SQLite
    {
    }
}
