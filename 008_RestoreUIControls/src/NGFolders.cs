namespace Restore.UIControls
{
    /// <summary>One row of the catalogue's folder table as NGRestoreUI binds it to the tree: the folder path and,
    /// for a plug-in's root, the plug-in's name (empty for plain folders).</summary>
    public class Folders
    {
        public string FolderName { get; set; }
        public string PlugInType { get; set; }
    }
}
