/*
 * Holds one directory entry: a name, number and location, the studio and show it belongs to, and
 * an optional ID. The two constructors differ only in whether the ID is supplied.
 */
namespace XScreenCloud.DTO
{
    public class DirectoryEntryDTO
    {
        public int? DirectoryEntryID
        {
            get;
            set;
        }

        public string Name
        {
            get;
            set;
        }

        public string Location
        {
            get;
            set;
        }

        public string Number
        {
            get;
            set;
        }

        public string StudioName
        {
            get;
            set;
        }

        public string ShowName
        {
            get;
            set;
        }

        public DirectoryEntryDTO()
        { }

        /// <summary>
        /// Arguments come in the order name, number, location, which is not the order the
        /// properties are declared, so positional calls need care; the ID stays null.
        /// </summary>
        public DirectoryEntryDTO(string name, string number, string location, string studioName, string showName)
        {
            DirectoryEntryID = null;
            Name = name;
            Location = location;
            Number = number;
            StudioName = studioName;
            ShowName = showName;
        }

        /// <summary>
        /// Same as the previous constructor, but sets DirectoryEntryID from a plain int, so the ID
        /// is never null here.
        /// </summary>
        public DirectoryEntryDTO(int directoryEntryID, string name, string number, string location, string studioName, string showName)
        {
            DirectoryEntryID = directoryEntryID;
            Name = name;
            Location = location;
            Number = number;
            StudioName = studioName;
            ShowName = showName;
        }
    }
}
