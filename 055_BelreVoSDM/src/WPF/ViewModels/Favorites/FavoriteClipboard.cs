using EvtaTra.Utilities;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using SDMUtilities.Models;
using SDMUtilities.Utilities;

namespace BelreVo.SDM.WPF.ViewModels.Favorites
{
    /// <summary>
    /// Holds a single cut or copied favourite node for the whole application until Reset or the
    /// next cut or copy.
    /// </summary>
    public static class FavoriteClipboard
    {
        private static bool _isCut;
        private static FavoriteTreeNode _node;

        public static void CutFavoriteNode(FavoriteTreeNode node)
        {
            _isCut = true;
            _node = node;
            
            if (node is FavoriteDirectory)
            {
                UsageLogger.Log(SdmUsageEvent.CutFavoriteDirectory);
            }
            else if (node is FavoriteEntry)
            {
                UsageLogger.Log(SdmUsageEvent.CutFavoriteEntry);
            }
        }

        public static void CopyFavoriteNode(FavoriteTreeNode node)
        {
            _isCut = false;
            _node = node;
            if (node is FavoriteEntry)
            {
                UsageLogger.Log(SdmUsageEvent.CopyFavoriteEntry);
            }
        }

        /// <summary>
        /// check if the selected node can be moved to the target directory
        /// it is valid if and only if:
        /// it is neither moving itself
        /// nor moving into one of its own subdirectories
        /// </summary>
        public static bool CanPaste(FavoriteDirectory targetDirectory)
        {
            // A node cannot be pasted into itself.
            if (_node == null || targetDirectory == null || _node == targetDirectory)
            {
                return false;
            }

            if (_node is FavoriteEntry)
            {
                return true;
            }

            if (!(_node is FavoriteDirectory))
            {
                return false;
            }

            var sourceDirectory = _node as FavoriteDirectory;
            // A directory cannot move into one of its own descendants, which would detach it from
            // the tree.
            return !sourceDirectory.IsParentOf(targetDirectory);
        }

        
        /// <summary>
        /// Paste the cut/copied node
        /// the targetNode can be a FavoriteDirectory, in that case, the cut/copied node is pasted under the directory
        /// it can also be a FavoriteEntry, in that case, the cut/copied node is pasted under the same directory containing the entry
        /// </summary>
        public static void PasteFavoriteNode(FavoriteTreeNode targetNode)
        {
            FavoriteDirectory targetDirectory = null;
            
            if (_node == null)
            {
                Logger.LogError("no cut/copied item");
                return;
            }

            if (targetNode is FavoriteEntry)
            {
                // Pasting onto an entry targets that entry's parent directory.
                targetDirectory = targetNode.Parent;
            }
            else if (targetNode is FavoriteDirectory)
            {
                targetDirectory = targetNode as FavoriteDirectory;
            }

            if (!CanPaste(targetDirectory))
            {
                Logger.LogDebug("Cannot paste favorite node");
                return;
            }

            // Pasting into the directory the node already lives in does nothing, for cut and copy
            // alike.
            if (_node.Parent == targetDirectory || targetDirectory == null)
            {
                return;
            }

            UsageLogger.Log(SdmUsageEvent.Paste);

            if (_isCut)
            {
                // Removed from its old parent before the parent is reassigned and added, so it is
                // never in two directories.
                _node.Delete();
                _node.Parent = targetDirectory;
                targetDirectory.AddFavoriteNode(_node);
            }
            else
            {
                // Only entries can be copied; copied directories are logged and ignored.
                if (_node is FavoriteEntry)
                {
                    var entryCopy = (_node as FavoriteEntry).GetCopy();
                    entryCopy.Parent = targetDirectory;
                    targetDirectory.AddFavoriteNode(entryCopy);
                }
                else
                {
                    Logger.LogWarning("Pasting directory is not supported.");
                }
            }
        }

        public static void Reset()
        {
            _isCut = false;
            _node = null;
        }

    }
}
