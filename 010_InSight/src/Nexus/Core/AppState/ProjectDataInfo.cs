/*
 * Project metadata: a new instance gets a fresh random Id, the name "New project" and an empty
 * Path. The author, date, version and directory fields start unset.
 */
using System;

namespace Nexus.Core.AppState;

public class ProjectDataInfo
{
    public Guid Id { get; set; } = Guid.NewGuid();
    public string Name { get; set; } = "New project";
    public string Path { get; set; } = string.Empty;

    public string Description { get; set; }
    public string CreatedBy { get; set; }
    public Guid CreatedById { get; set; }
    public string ModifiedBy { get; set; }
    public Guid ModifiedById { get; set; }

    public DateTime CreatedOn { get; set; }
    public DateTime ModifiedOn { get; set; }

    public string AppVersion { get; set; }
    public string Directory { get; set; }
}
