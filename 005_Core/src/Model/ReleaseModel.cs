/*
 * Copies one release record from its cloud DTO. A null DTO leaves ReleaseID null, so callers can
 * tell that no release was given.
 */
using System;

namespace Core.Model
{
    public class ReleaseModel
    {
        public int? ReleaseID { get; set; }
        public String URL { get; set; }
        public ReleaseState State { get; set; }
        public Version Version { get; set; }

        public ReleaseModel(XScreenCloud.DTO.ReleaseDTO dto)
        {
            if (dto != null)
            {
                ReleaseID = dto.ReleaseID;
                URL = dto.URL;

                ReleaseState rs;
                // A state name that does not parse leaves State at its default enum value.
                if (Enum.TryParse(dto.State.ToString(), out rs))
                {
                    State = rs;
                }
                Version = dto.GetVersion();
            }
            else
            {
                ReleaseID = null;
            }
        }
    }
}
