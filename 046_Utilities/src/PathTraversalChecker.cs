using System.Linq;

namespace Utilities
{
    public class PathTraversalChecker
    {
        /// <summary>
        /// Checks if path contains "../" or "..\" or a ".." segment which could indicate a path traversal
        /// </summary>
        /// <param name="path">The path to check</param>
        /// <returns>Returns true if a path traversal is detected</returns>
        public static bool CheckForPathTraversal(string path)
        {
            if(path.Contains(@"../") || path.Contains(@"..\"))
                return true;
            if(path.Split('/', '\\').Any(segment => segment == ".."))
                return true;
            return false;
        }
    }
}
