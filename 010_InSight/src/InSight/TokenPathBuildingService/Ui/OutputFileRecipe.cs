/*
 * Keeps an output destination folder with a folder-name and a file-name building service, and
 * turns them into one text line and back. The line is the destination, the used folder blocks and
 * the used file blocks, joined by colons.
 */
using System;
#nullable disable warnings

namespace InSight.TokenPathBuildingService.Ui
{
    class OutputFileRecipe
    {
        /// <summary>
        /// A null service is replaced by a new default one, so both service properties are set
        /// after construction.
        /// </summary>
        public OutputFileRecipe(string destinationFolder, FolderNameBuildingService folderService = null, FileNameBuildingService fileService = null)
        {
            DestinationFolder = destinationFolder;
            if (folderService == null)
                FolderNameBuildingService = new FolderNameBuildingService();
            else
                FolderNameBuildingService = folderService;
            if (fileService == null)
                FileNameBuildingService = new FileNameBuildingService();
            else
                FileNameBuildingService = fileService;
        }
        public bool Deserialize(string text)
        {
            // Splits on the first two colons only, so a colon inside the file-name blocks
            // survives. A leading drive letter (such as C:\) is kept with the destination folder
            // and is not counted as a separator.
            int driveLength = (text.Length > 2 && char.IsLetter(text[0]) && text[1] == ':' && (text[2] == '\\' || text[2] == '/')) ? 2 : 0;
            string[] lines = text.Substring(driveLength).Split(':', 3);
            // With fewer than two separating colons nothing is changed and false is returned.
            if (lines.Length < 3)
                return false;
            DestinationFolder = text.Substring(0, driveLength) + lines[0];
            FolderNameBuildingService.DeserializeBlocks(lines[1]);
            FileNameBuildingService.DeserializeBlocks(lines[2]);
            return true;
        }

        /// <summary>
        /// Reading this back with Deserialize gives the same parts only while the destination
        /// (after any drive prefix) and the folder blocks contain no colon.
        /// </summary>
        public string Serialize()
        {
            string f_serialized = FolderNameBuildingService.SerializeUsedBlocks();
            string n_serialized = FileNameBuildingService.SerializeUsedBlocks();
            string result = this.DestinationFolder + ":" + f_serialized + ":" + n_serialized;
            return result;
        }
        public string DestinationFolder { get; set; }
        public FolderNameBuildingService FolderNameBuildingService { get; private set; }
        public FileNameBuildingService FileNameBuildingService { get; private set; }
    }
}
