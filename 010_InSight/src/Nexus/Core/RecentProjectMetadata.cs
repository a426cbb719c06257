/*
 * Plain data for a project entry: its name, owner, tags, file, last change time and a flag telling
 * whether its path is valid.
 */
using System;

namespace Nexus.Core
{
    public class RecentProjectMetadata
    {
        // Public Properatis
        public string Name { get; set; }
        public string Owner { get; set; }
        public string Tags { get; set; }
        public string File { get; set; }
        public DateTime LastChange { get; set; }
        public bool ValidPath { get; set; }
    }
}
