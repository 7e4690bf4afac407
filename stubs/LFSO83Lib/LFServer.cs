// Stand-in for LFSO83Lib's LFServer, the repository server of the repository SDK.
// HasFeature is the server's licence answer. It ALWAYS answers false, for every feature (the
// IXHTE licence is not in force here); no file, setting, argument or environment variable
// changes that.
namespace LFSO83Lib
{
    public class LFServer
    {
        public bool HasFeature(string feature)
        {
            return false;
        }
    }
}
