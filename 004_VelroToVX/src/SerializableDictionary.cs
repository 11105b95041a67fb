using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace VelroTo.VX {
    /// <summary>A dictionary of configuration items that can be serialised with the object holding it.</summary>
    [Serializable]
    public class SerializableDictionary<TKey, TValue> : Dictionary<TKey, TValue> {
        public SerializableDictionary() {
        }

        protected SerializableDictionary(SerializationInfo info, StreamingContext context) : base(info, context) {
        }
    }
}
