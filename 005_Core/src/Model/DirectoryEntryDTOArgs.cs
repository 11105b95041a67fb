/*
 * Event payload holding directory DTOs as given; the list constructor keeps the caller's list
 * reference, whereas the single-entry constructor creates a one-item list.
 */
using System;
using System.Collections.Generic;
using XScreenCloud.DTO;

namespace Core.Model
{
    public class DirectoryEntryDTOArgs : System.EventArgs
    {
        public List<DirectoryEntryDTO> DirectoryEntries;

        public DirectoryEntryDTOArgs(DirectoryEntryDTO directoryEntry)
        {
            DirectoryEntries = new List<DirectoryEntryDTO>();
            DirectoryEntries.Add(directoryEntry);
        }

        public DirectoryEntryDTOArgs(List<DirectoryEntryDTO> directoryEntries)
        {
            DirectoryEntries = directoryEntries;
        }
    }
}
