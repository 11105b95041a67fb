/*
 * Holds one directory entry (name, number, location, studio and show) and converts it to and from
 * DirectoryEntryDTO. A null DirectoryEntryID marks an entry that has no id yet.
 */
using XScreenCloud.DTO;
namespace Core
{
    public class DirectoryEntryModel
    {
        /// <summary>
        /// Text fields start as empty strings rather than null.
        /// </summary>
        public DirectoryEntryModel()
        {
            DirectoryEntryID = null;
            Name = "";
            Location = "";
            Number = "";
            StudioName = "";
            ShowName = "";
        }
        /// <summary>
        /// No id is set, so DTO() will build the DTO without an id.
        /// </summary>
        public DirectoryEntryModel(string name, string number, string location, string studioName, string showName)
        {
            DirectoryEntryID = null;
            Name = name;
            Location = location;
            Number = number;
            StudioName = studioName;
            ShowName = showName;
        }
        public DirectoryEntryModel(int directoryEntryID, string name, string number, string location, string studioName, string showName)
        {
            DirectoryEntryID = directoryEntryID;
            Name = name;
            Location = location;
            Number = number;
            StudioName = studioName;
            ShowName = showName;
        }
        /// <summary>
        /// Copies every field from the DTO, including its id.
        /// </summary>
        public DirectoryEntryModel(DirectoryEntryDTO directoryEntryDTO)
        {
            this.DirectoryEntryID = directoryEntryDTO.DirectoryEntryID;
            this.Name = directoryEntryDTO.Name;
            this.Location = directoryEntryDTO.Location;
            this.Number = directoryEntryDTO.Number;
            this.StudioName = directoryEntryDTO.StudioName;
            this.ShowName = directoryEntryDTO.ShowName;
        }
        public DirectoryEntryDTO DTO()
        {
            // Picks the DTO constructor by whether an id exists; with an id the nullable value is
            // cast to int.
            if (this.DirectoryEntryID == null)
            {
                return new DirectoryEntryDTO(this.Name, this.Number, this.Location, this.StudioName, this.ShowName);
            }
            else
                return new DirectoryEntryDTO((int)this.DirectoryEntryID, this.Name, this.Number, this.Location, this.StudioName, this.ShowName);
        }
        public int? DirectoryEntryID { get; set; }
        public string Name { get; set; }
        public string Location { get; set; }
        public string Number { get; set; }
        public string StudioName { get; set; }
        public string ShowName { get; set; }
    }
}
