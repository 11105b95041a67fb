/*
 * Polls the studio's line list and turns each entry into one line-state event. RefreshLineStates
 * fetches entries with GetShowLines, splits each with SplitList, parses its state texts into the
 * event args' enums and passes the result to RaiseOnLineStateChanged, numbering lines from 1 in
 * list order. Errors are swallowed per line and for the whole refresh.
 */
using System;
using System.Collections.Generic;
using System.Net;

namespace VelroTo.VX
{
    public class VxStudioMaster : VxStudio
    {
        public Guid StudioGuid { get; private set; }

        public Guid DeviceLayoutGuid { get; private set; }

        /// <summary>Lines whose port is in a line association; nothing fills it yet.</summary>
        protected Dictionary<int, bool> m_portsInLineAssociation = new Dictionary<int, bool>();

        /// <summary>
        /// Passes "Master" and a three-second span to the base constructor; the two GUIDs are only
        /// stored here.
        /// </summary>
        public VxStudioMaster(IPAddress address, string userName, string password, int studioID, Guid studioGuid, Guid deviceLayoutGuid)
            :
            base(address, userName, password, studioID, "Master", TimeSpan.FromSeconds(3.0))
        {
            StudioGuid = studioGuid;
            DeviceLayoutGuid = deviceLayoutGuid;
        }

        public void RefreshLineStates()
        {
            // Any throw from GetShowLines or SplitList ends the whole refresh quietly; events
            // raised before it stay raised.
            try
            {
                List<string> lineStatesList = GetShowLines();
                // i is the 1-based line number of each event; an empty entry still advances it,
                // but an entry that splits into one item hits continue before the increment, so
                // the next entry gets the same number.
                int i = 1;
                foreach (string line in lineStatesList)
                {
                    if (!string.IsNullOrEmpty(line))
                    {
                        List<string> subLine = SplitList(line);
                        if (subLine.Count == 1) { continue; }

                        string XMLCallAttributes = "";
                        // The event is marked busy only when the base IsBusy is set and line i has
                        // no true entry here; the key is the line number i.
                        bool isPortInLineAssociation = m_portsInLineAssociation.ContainsKey(i) && m_portsInLineAssociation[i];

                        try
                        {
                            // Unknown state text, a missing field or a port that is no number
                            // throws, and the inner catch drops only this line's event. Only fields
                            // 0, 1, 4 and 5 of the entry are read.
                            int port = subLine[5] == null ? 0 : int.Parse(subLine[5].Trim());
                            // Uses the second constructor: field 5 goes to Hybrid, field 4 to
                            // Remote, Direction is empty, Port and Cause are 0, and the empty
                            // XMLCallAttributes fills OwnerIP, leaving CallerID at its default.
                            RaiseOnLineStateChanged(
                                new VxStudioLineStateChangedEventArgs(i,
                                                                     (VxStudioLineStateChangedEventArgs.VxLineState)Enum.Parse(typeof(VxStudioLineStateChangedEventArgs.VxLineState), subLine[0].Trim()),
                                                                     (VxStudioLineStateChangedEventArgs.VxCallState)Enum.Parse(typeof(VxStudioLineStateChangedEventArgs.VxCallState), subLine[1].Trim()),
                                                                      port, subLine[4].Trim(), string.Empty, 0, 0, !isPortInLineAssociation && IsBusy, XMLCallAttributes));
                        }
                        catch (Exception)
                        {
                        }
                    }
                    i++;
                }
            }
            catch (Exception)
            {
            }
        }
    }
}
