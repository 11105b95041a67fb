/*
 * Manages VX system configuration over one command connection: listing studios and shows, creating
 * and deleting their config entries, and reading back full studio and show records. Each call
 * sends one text command through SendMessageWaitResponse with a three-second span and parses the
 * reply by string slicing, splitting and Enum.Parse. GetAllStudios and GetAllShows fetch the id
 * list first, then send one request per id and rebuild each object field by field.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;

namespace VelroTo.VX
{
    /// <summary>
    /// Represents a VX client class that is used for VX management.
    /// </summary>	
    public class VxSystem : VxTcpClientImmediateConnect
    {
        /// <summary>
        /// Initializes a new instance of object.
        /// </summary>
        public VxSystem(IPAddress address, string userName, string password)
            :
            base(address, userName, password)
        {
            // Every instance starts with PerformAutoPing off; what that does lies in the base
            // class.
            PerformAutoPing = false;
        }

        /// <summary>
        /// Keys are the first field of each studio item and values the second, both trimmed; an
        /// item splitting into ["3", "Main"] gives 3 → Main. A reply without studio_list, an item
        /// with fewer than two fields or a repeated key throws.
        /// </summary>
        public Dictionary<string,string> GetStudioList()
        {
            Dictionary<string, string> retList = new Dictionary<string, string>();
            string serverResponse = SendMessageWaitResponse("get cc studio_list", "indi cc ", "ack cc ", TimeSpan.FromSeconds(3.0));
            if (serverResponse.StartsWith("indi cc"))
            {
                serverResponse = serverResponse.Replace("indi cc", string.Empty).Trim();
            }
            Dictionary<string, string> getParametersRes = GetParameters(serverResponse);
            string list = getParametersRes["studio_list"];
            List<string> paramsList = SplitList(list);

            List<string> studioItems;
            foreach (string item in paramsList)
            {
                studioItems = SplitList(item);
                retList.Add(studioItems[0].Trim(), studioItems[1].Trim());
            }
            return retList;
        }

        /// <summary>
        /// Unlike GetStudioList, the last two fields of each item become key and value, so leading
        /// fields are ignored: ["1","x","7","News"] gives 7 → News. A single-field item makes the
        /// index -1 and throws.
        /// </summary>
        public Dictionary<string, string> GetShowList()
        {
            Dictionary<string, string> retList = new Dictionary<string, string>();
            string serverResponse = SendMessageWaitResponse("get cc show_list", "indi cc ", "ack cc ", TimeSpan.FromSeconds(3.0));
            if (serverResponse.StartsWith("indi cc"))
            {
                serverResponse = serverResponse.Replace("indi cc", string.Empty).Trim();
            }
            Dictionary<string, string> getParametersRes = GetParameters(serverResponse);
            string list = getParametersRes["show_list"];
            List<string> paramsList = SplitList(list);

            List<string> studioItems;
            foreach (string item in paramsList)
            {
                studioItems = SplitList(item);
                retList.Add(studioItems[studioItems.Count - 2].Trim(), studioItems[studioItems.Count - 1].Trim());
            }
            return retList;
        }

        /// <summary>
        /// Same parsing as GetShowList, but for "get studio show_list", whose reply carries the
        /// shorter "indi" prefix.
        /// </summary>
        public Dictionary<string, string> GetStudioShows()
        {
            Dictionary<string, string> retList = new Dictionary<string, string>();
            string serverResponse = SendMessageWaitResponse("get studio show_list", "indi ", "ack cc ", TimeSpan.FromSeconds(3.0));
            if (serverResponse.StartsWith("indi"))
            {
                serverResponse = serverResponse.Replace("indi", string.Empty).Trim();
            }
            Dictionary<string, string> getParametersRes = GetParameters(serverResponse);
            string list = getParametersRes["show_list"];
            List<string> paramsList = SplitList(list);

            List<string> studioItems;
            foreach (string item in paramsList)
            {
                studioItems = SplitList(item);
                retList.Add(studioItems[studioItems.Count - 2].Trim(), studioItems[studioItems.Count - 1].Trim());
            }
            return retList;
        }

        /// <summary>
        /// Fills the ten slots {0} to {9} from the studio object: num_hyb_fixed and num_hybrids are
        /// the counts of FixedHybrids and SelectableHybrids, auto_answer_fixed is the enum name,
        /// and the list values come from the object's LWCP helpers inside brackets. The command
        /// text is returned, not the reply.
        /// </summary>
        public string CreateStudio(VxConfigStudio vxs)
        {
            StringBuilder messageBuilder = new StringBuilder();
            messageBuilder.Append("set config.studio#{0} name=\"{1}\", show_id={2}, num_hyb_fixed={3}, num_hybrids={4}, auto_answer_fixed={5},");
            messageBuilder.Append("hybrid_list=[{6}], phold={7}, aec=[{8}], gpio=[{9}] ");
            string messageStepOne = messageBuilder.ToString();
            string msg;

            msg = string.Format(messageStepOne, vxs.StudioId.ToString(), vxs.StudioName, vxs.CurrentShowId.ToString(), vxs.FixedHybrids.Count.ToString(), vxs.SelectableHybrids.Count.ToString(),
                                             vxs.AutoAnswerFixedLines.ToString(), vxs.GetHybridsListLWCPParams(), vxs.ProgramOnHoldLwChannel.ToString(), vxs.GetAECLWCPParams(), vxs.GetGPIOLWCPParams());
            SendMessageWaitResponse(msg, "ack config $status=OK", "ack config $status=ERR", TimeSpan.FromSeconds(3.0));
            return msg;
        }

        /// <summary>
        /// Returns the command text, so id 4 gives "del config.studio#4"; the reply is neither
        /// inspected nor returned.
        /// </summary>
        public string DeleteStudio(int id)
        {
            string message = string.Format("del config.studio#{0}", id);
            SendMessageWaitResponse(message, "ack config $status=OK", "ack config $status=ERR", TimeSpan.FromSeconds(3.0));
            return message;
        }

        /// <summary>
        /// Sends id, name and the bracketed line list in one command and returns that command text.
        /// </summary>
        public string CreateShow(VxConfigShow vxShow)
        {
            //Create basic data for show as name and id
            StringBuilder messageBuilder = new StringBuilder();
            messageBuilder.Append("set config.show#{0} name=\"{1}\", lines=[{2}]");
            string messageStepOne = string.Format(messageBuilder.ToString(), vxShow.Id.ToString(), vxShow.Name, vxShow.GetShowLineListLWCPParams());
            SendMessageWaitResponse(messageStepOne, "ack config $status=OK", "ack config $status=ERR", TimeSpan.FromSeconds(3.0));
            return messageStepOne;
        }

        public string DeleteShow(int id)
        {
            string message = string.Format("del config.show#{0}", id);
            SendMessageWaitResponse(message, "ack config $status=OK", "ack config $status=ERR", TimeSpan.FromSeconds(3.0));
            return message;
        }

        /// <summary>
        /// Only double quotes and equals signs are stripped from the reply; any prefix it carries
        /// stays in the result.
        /// </summary>
        public string GetServerVersion()
        {
            string serverResponse = SendMessageWaitResponse("get cc server_version", "indi cc server_version", "ack cc $status=ERR", TimeSpan.FromSeconds(3.0));
            return serverResponse.Replace("\"", string.Empty).Replace("=", string.Empty);
        }
        
        /// <summary>
        /// Values are cut out by ExtractBetweenTwoParms, which ends each value at the next field's
        /// name, so the reply must list fields in the requested order. A parse error outside the
        /// GPIO block propagates and discards the whole list.
        /// </summary>
        public List<VxConfigStudio> GetAllStudios()
        {
            List<VxConfigStudio> studioList = new List<VxConfigStudio>();
            foreach (string id in GetStudioList().Keys)
            {
                string message = string.Format("get config.studio#{0} id, name, show_id, num_hyb_fixed, num_hybrids, auto_answer_fixed, hybrid_list, phold, aec, gpio", id);
                string serverResponse = SendMessageWaitResponse(message, string.Format("indi config.studio#{0}", id), "ack config ", TimeSpan.FromSeconds(3.0));
                VxConfigStudio item = new VxConfigStudio();
                item.StudioId = Convert.ToInt32(ExtractBetweenTwoParms("id=", "name=", serverResponse));
                item.StudioName = ExtractBetweenTwoParms("name=", "show_id=", serverResponse);
                item.CurrentShowId = Convert.ToInt32(ExtractBetweenTwoParms("show_id=", "num_hyb_fixed=", serverResponse));
                // Only the exact text ENABLED maps to ENABLED; any other value becomes DISABLED.
                item.AutoAnswerFixedLines = ExtractBetweenTwoParms("auto_answer_fixed=", "hybrid_list=", serverResponse) == VxGeneralState.ENABLED.ToString() ? VxGeneralState.ENABLED : VxGeneralState.DISABLED;
                item.ProgramOnHoldLwChannel = Convert.ToInt32(ExtractBetweenTwoParms("phold=", "aec=", serverResponse));
                //Hybrid stuff
                string hybridList4Studio = ExtractBetweenTwoParms("hybrid_list=", "phold=", serverResponse);
                // The value has lost its trailing comma, so an empty list equals "[]". For
                // [[1,2,A:Fixed,S],[3,4,B,S]], with S a state name, splitting on "]," gives
                // "[[1,2,A:Fixed,S" and "[3,4,B,S]]", and stripping brackets leaves four comma
                // fields each.
                if (hybridList4Studio != "[]")
                {
                    string[] hybridListSplit = Regex.Split(hybridList4Studio, Regex.Escape("],"));
                    foreach (string hybrid in hybridListSplit)
                    {
                        string[] hybridData = hybrid.Replace("[", string.Empty).Replace("]", string.Empty).Split(',');

                        VxStudioHybrid hybOb = new VxStudioHybrid(Convert.ToInt32(hybridData[0]), Convert.ToInt32(hybridData[1]), hybridData[2], 
                            (VxHybridState)Enum.Parse(typeof(VxHybridState), hybridData[3]));
                        // Each dictionary is created on first use and keyed 1, 2, … in reply
                        // order, so a studio without hybrids of one kind keeps that dictionary
                        // null.
                        if (hybridData[2].Contains(":Fixed"))
                        {
                            if (item.FixedHybrids == null) { item.FixedHybrids = new SerializableDictionary<int, VxStudioHybrid>(); }
                            item.FixedHybrids.Add(item.FixedHybrids.Count + 1, hybOb);
                        }
                        else
                        {
                            if (item.SelectableHybrids == null) { item.SelectableHybrids = new SerializableDictionary<int, VxStudioHybrid>(); }
                            item.SelectableHybrids.Add(item.SelectableHybrids.Count + 1, hybOb);
                        }
                    }
                }
                string aec = ExtractBetweenTwoParms("aec=", "gpio=", serverResponse);
                string[] aecSplit = aec.Replace("[", string.Empty).Replace("]", string.Empty).Split(',');
                // Only the first bracketed AEC field is read.
                item.EnableAEC = (VxGeneralState)Enum.Parse(typeof(VxGeneralState), aecSplit[0]);

                //GPIO stuff
                string gpioList = Regex.Split(serverResponse, "gpio=")[1];
                string[] splitGpio = Regex.Split(gpioList, "]],");
                // A malformed channel ends the loop but keeps channels already added. The
                // dictionary is created as the loop's first step and Regex.Split returns at least
                // one part, so GPIOChannels is non-null when counted below.
                try
                {
                    foreach (string gpio in splitGpio)
                    {
                        if (item.GPIOChannels == null) { item.GPIOChannels = new SerializableDictionary<int, VxGPIOChannel>(); }
                        string[] gpioListData = Regex.Split(gpio.Replace("\"", string.Empty).Replace("[", string.Empty).Replace("]", string.Empty), ",");
                        VxGPIOChannel gpioItem = new VxGPIOChannel(item.GPIOChannels.Count + 1, gpioListData[0], gpioListData[1], gpioListData[2], gpioListData[3], gpioListData[4], //index 0-4
                                                                   gpioListData[5], gpioListData[6], gpioListData[7], gpioListData[8], gpioListData[9], gpioListData[10]); //index 5-10

                        item.GPIOChannels.Add(gpioItem.InternalId, gpioItem);
                    }
                }
                catch { }
                item.GPIOChannelCount = item.GPIOChannels.Count;
                studioList.Add(item);
            }
            return studioList;
        }
            
        /// <summary>
        /// An error reading id or name propagates to the caller; an error in line parsing only
        /// stops it, and the show is still added with the lines parsed so far.
        /// </summary>
        public List<VxConfigShow> GetAllShows()
        {
            List<VxConfigShow> showList = new List<VxConfigShow>();
            foreach (string id in GetShowList().Keys)
            {
                string message = string.Format("get config.show#{0} id, name, lines", id);
                string serverResponse = SendMessageWaitResponse(message, string.Format("indi config.show#{0}", id), "ack config ", TimeSpan.FromSeconds(3.0));
                VxConfigShow item = new VxConfigShow();
                item.Id = Convert.ToInt32(ExtractBetweenTwoParms("id=", "name=", serverResponse));
                item.Name = ExtractBetweenTwoParms("name=", "lines=", serverResponse);
                int lineCounter = 1;
                try
                {
                    // Lines run from "lines=" to the reply's end and skip ExtractBetweenTwoParms,
                    // so no trailing character is dropped. Each entry needs six fields (three
                    // strings, an int, a VxGeneralState name, an int) and is keyed from 1 in reply
                    // order.
                    string showLineList = serverResponse.Substring(serverResponse.IndexOf("lines=")).Replace("lines=", string.Empty);
                    if (showLineList != "[]")
                    {
                        string[] lineListSplit = Regex.Split(showLineList, Regex.Escape("],"));
                        foreach (string lineList in lineListSplit)
                        {
                            string[] lineData = lineList.Replace("[", string.Empty).Replace("]", string.Empty).Split(',');
                            VxShowLine vxLine = new VxShowLine(lineCounter, lineData[0], lineData[1], lineData[2], Convert.ToInt32(lineData[3]), (VxGeneralState)Enum.Parse(typeof(VxGeneralState), lineData[4]), Convert.ToInt32(lineData[5]));
                            item.ShowLines.Add(lineCounter, vxLine);
                            lineCounter++;
                        }
                    }
                }
                catch (Exception) { }
                showList.Add(item);
            }
            return showList;
        }

        /// <summary>
        /// Takes text from the first occurrence of param, deletes everything from nextParam on,
        /// removes param and all quotes, trims and drops the last character. For name="Main",
        /// show_id=2 this yields name="Main", → Main, → Main. A missing marker makes IndexOf return
        /// -1 and Substring throw.
        /// </summary>
        private string ExtractBetweenTwoParms(string param, string nextParam, string wholeS)
        {
            string tempRes = wholeS.Substring(wholeS.IndexOf(param));
            tempRes = tempRes.Replace(tempRes.Substring(tempRes.IndexOf(nextParam)), string.Empty);
            tempRes = tempRes.Replace(param, string.Empty).Replace("\"", string.Empty).Trim();
            return tempRes.Substring(0, tempRes.Length - 1);
        }

        public override string ToString()
        {
            return "VxTcpClient (System)";
        }
    }
}
