/*
 * Holds one image's name, path and date, taken from a file record, plus flags for inclusion and
 * presence at the destination.
 */
using System;

namespace InSight.UiMain.UiCopyView
{
  struct ImageInformation
  {
    /// <summary>
    /// By default an entry is included and not found at the destination.
    /// </summary>
    public ImageInformation(FileManagement.FileInformation fileInformation, bool included = true, bool fileFoundAtDestination = false)
    {
      Name = fileInformation.Name;
      Path = fileInformation.Path;
      Date = fileInformation.Date;
      Included = included;
      FileFoundAtDestination = fileFoundAtDestination;
    }
    public String Name { get; set; }
    public String Path { get; set; }
    public DateTime Date { get; set; }
    public Boolean Included { get; set; }
    public Boolean FileFoundAtDestination { get; set; }
  }
}
