using System;
#nullable disable warnings

namespace InSight.TokenPathBuildingService.Ui
{
    class OutputFileRecipe
    {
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
            // survives. A destination folder holding a colon (such as a drive letter) shifts every
            // part and breaks the round trip with Serialize.
            string[] lines = text.Split(':', 3);
            // Text with fewer than two colons leaves the recipe unchanged and reports failure.
            if (lines.Length < 3)
                return false;
            DestinationFolder = lines[0];
            FolderNameBuildingService.DeserializeBlocks(lines[1]);
            FileNameBuildingService.DeserializeBlocks(lines[2]);
            return true;
        }

        public string Serialize()
        {
            string f_serialized = FolderNameBuildingService.SerializeUsedBlocks();
            string n_serialized = FileNameBuildingService.SerializeUsedBlocks();
            // Layout is folder:folderBlocks:fileBlocks, the order Deserialize reads back.
            string result = this.DestinationFolder + ":" + f_serialized + ":" + n_serialized;
            return result;
        }
        public string DestinationFolder { get; set; }
        public FolderNameBuildingService FolderNameBuildingService { get; private set; }
        public FileNameBuildingService FileNameBuildingService { get; private set; }
    }
}
