/*
 * Fixed source label and format number for web API imports.
 */
namespace DorriRex.Utils
{
    public class MeridianTransImportParam
    {
        public const string ImportSource = "WebApi Import";
        public const int ImportFormat = 2;
    }
}
