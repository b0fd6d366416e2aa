// Stand-in for the outside IlinkDatevLink library, which can't be had here: only the type
// that PluginSearchDatev.Module1 declares its fields with. Nothing of it is called.
namespace IlinkDatevLink
{
    public class Progress
    {
    }
}
