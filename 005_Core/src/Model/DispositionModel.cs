/*
 * Pairs a Guid with an integer ID; the parameterless constructor sets both to their type defaults.
 */
using System;

namespace Core.Model
{
    public class DispositionModel
    {
        public System.Guid Guid { get; set; }

        public int ID { get; set; }

        public DispositionModel()
        {
            Guid = System.Guid.Empty;
            ID = 0;
        }

        public DispositionModel(System.Guid guid, int ID)
        {
            this.Guid = guid;
            this.ID = ID;
        }
    }
}
