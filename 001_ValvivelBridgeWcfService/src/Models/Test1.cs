/*
 * Declares an empty model class with no members or behavior.
 */
using System.ServiceModel;

namespace ValvivelBridgeWcfService.Models
{
    public class Test1
    {
    }
}
