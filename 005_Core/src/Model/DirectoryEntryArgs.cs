/*
 * Event payload that turns directory DTOs into DirectoryEntryModel objects in a new list, so
 * listeners receive models rather than DTOs.
 */
using XScreenCloud.DTO;
using System.Collections.Generic;

namespace Core.Model
{
    public class DirectoryEntryArgs : System.EventArgs
    {
        public List<DirectoryEntryModel> DirectoryEntries;

        public DirectoryEntryArgs(DirectoryEntryDTO directoryEntry)
        {
            DirectoryEntries = new List<DirectoryEntryModel>();
            DirectoryEntries.Add(new DirectoryEntryModel(directoryEntry));
        }

        public DirectoryEntryArgs(List<DirectoryEntryDTO> directoryDTOEntries)
        {
            DirectoryEntries = new List<DirectoryEntryModel>();
            // Input order is kept and the caller's DTO list is left unchanged.
            directoryDTOEntries.ForEach(dto => DirectoryEntries.Add(new DirectoryEntryModel(dto)));
        }
    }
}
