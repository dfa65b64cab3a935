/*
 * Maps a path to a replacement held in customPaths, but only for one key. Other keys and unmatched
 * paths return the path unchanged.
 */
using System;

namespace Licensing {
  internal class ValueResolver : IStringResolver {

    private RenameMap<string,string> customPaths = null;

    protected internal ValueResolver() {
      customPaths = new RenameMap<string,string>();
    }

    /// <summary>
    /// Checks if there is a custom xpath if selected.
    /// </summary>
    public String Resolve(string key, string path){
      string result = path;
      string custom, resolved;
      bool flag = key.Equals(LocaleSettings.l);
      if (flag) {
        custom = customPaths.h(path);
        // A lookup result that qV rejects leaves the original path in place.
        flag = ExpressionUtil.qV(custom);
        if (!flag) {
          result = custom;
        }
      }
      resolved = result;
      return resolved;
    }

    /// <summary>
    /// A single shared resolver with its own map.
    /// </summary>
    public static ValueResolver Instance = new ValueResolver();
  }
}
