/*
 * Declares an empty internal class with no members or behaviour.
 */
using Newtonsoft.Json;
using RalveZo.Models;

namespace RalveZo.Utils
{
    internal class Test2
    {
    }
}
