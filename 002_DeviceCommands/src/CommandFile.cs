using System;
using System.IO.Ports; // Include serial port enumeration.
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace DeviceCommands
{
    public class CommandFile
    {
        // Used for returning commands or responses after extracting hex and performing template.
        public enum CommandResponseType : int
        {
            command, response, baud, databits, parity, stopbits
        };

        // This struct will contain the commands for use at runtime.
        // For each command a descriptor of the command will be placed in each struct.
        // Based on the type of command, the decoding code will be different for a given command.
        // These commands will be contained in an array.
        public enum CommandTypes : int
        {
            CS,
            CR,
            CO,
            CP,
            SR,
            DM,
            MB,
            CI
        }
        /// <summary>
        /// All strings keep the uppercased tokens from the file. Parts a command type does not use
        /// stay null.
        /// </summary>
        public struct commandelement
        {
            public bool isvalid;
            public CommandTypes commandtype;
            public string CommandTimeout;
            public string Command;
            public string Response;
            public string BaudRate;
            public string DataBits;
            public string Parity;
            public string StopBits;
        }

        public string fileversion { get; set; }
        public string description { get; set; }
        public string configversion { get; set; }
        public string baudrate { get; set; }    // Used to configure serial port before issuing commands.
        public string databits { get; set; }    // Used to configure serial port before issuing commands.
        public string parity { get; set; }  // Used to configure serial port before issuing commands.
        public string stopbits { get; set; }    // Used to configure serial port before issuing commands.

        public int fieldcount { get; set; }

        public int numberofcommands { get; set; } // Used to verify correct LDS load and commands

        private string[] validversions = { "01.00.01", "01.00.02", "02.00.00" };
        /// <summary>
        /// Holds boxed commandelement values. getcommand returns a copy, so changing it does not
        /// alter the stored command.
        /// </summary>
        private ArrayList privatecommands = new ArrayList(); // commandelement
        private List<KeyValuePair<string,string>> definedfields = new List<KeyValuePair<string,string>>();

        public List<KeyValuePair<string,string>> getfieldlist() {
            return definedfields;
        }

        public System.IO.Ports.Parity GetParity(string strSourceParity) {
            // Codes are case-sensitive and expect the single uppercase letter that load produces.
            // Anything else, including "N", maps to None.
            if (strSourceParity == "O") {
                return Parity.Odd;
            } else if (strSourceParity == "E") {
                return Parity.Even;
            } else if (strSourceParity == "M") {
                return Parity.Mark;
            } else if (strSourceParity == "S") {
                return Parity.Space;
            } else {
                return Parity.None;
            }
        }

        public StopBits GetStopBits(string strSourceStopBits) {
            // Only "0", "1.5" and "2" are recognised. Anything else maps to One. SerialPort
            // rejects StopBits.None when it is assigned.
            if (strSourceStopBits == "0") {
                return StopBits.None;
            } else if (strSourceStopBits == "1.5") {
                return StopBits.OnePointFive;
            } else if (strSourceStopBits == "2") {
                return StopBits.Two;
            } else {
                return StopBits.One;
            }
        }

        public void setfieldvalue(KeyValuePair<string,string> newKVP) {
            bool found = false;
            if (newKVP.Key.Trim() != string.Empty) {
                foreach (KeyValuePair<string,string> existingKVP in definedfields) {
                    // Only a key already found by load can be changed, and unknown keys are
                    // silently dropped.
                    if (existingKVP.Key == newKVP.Key) {
                        found = true;
                        definedfields.Remove(existingKVP);
                        break;
                    }
                }
                if (found) {
                    // The updated pair goes to the end of the list, so setting values reorders
                    // getfieldlist.
                    definedfields.Add(newKVP);
                }
            }
        }

        public string getfieldvalue(string KeyName) {
            foreach (KeyValuePair<string, string> KVP in definedfields) {
                // An unknown name gives an empty string.
                if (KVP.Key == KeyName) {
                    return KVP.Value;
                }
            }
            return string.Empty;
        }

        public bool allfieldshavevalues() {
            foreach (KeyValuePair<string, string> KVP in definedfields) {
                if (KVP.Value.Trim() == string.Empty) {
                    return false;
                }
            }
            return true;
        }

        private int[] IndexOfAll(string oString, string sString) {
            if ((oString == null) || (sString == null)) {
                return null;
            }
            List<int> temp = new List<int>();
            int i2 = 0;
            for (int i = 0; i < oString.Length; i++) {
                i2 = oString.IndexOf(sString, i);
                if (i2 != -1) {
                    temp.Add(i2);
                    // The loop resumes one past the match, so occurrences can overlap. For "aaa"
                    // searching "aa" the result is {0, 1}. A match at the last index ends the
                    // loop.
                    i = i2;
                }
            }
            return temp.ToArray();
        }

        private bool validfileversion(string strfileversion) {
            string strtemp = strfileversion.Trim();
            // Versions must be exactly eight characters after trimming, such as "01.00.02", and
            // must appear in validversions.
            if (strtemp.Length != 8) {
                return false;
            }
            for (int i2 = 0; i2 <= validversions.GetUpperBound(0); i2++) {
                if (validversions[i2] == strtemp) {
                    return true;
                }
            }
            return false;
        }

        private string stripcomment(string stroriginal) {
            int i;
            // An apostrophe starts a comment anywhere in a line, so no quoted value can contain
            // one.
            i = stroriginal.IndexOf("'", 0);
            if (i == -1) return stroriginal;
            if (i == 0) return string.Empty;
            return stroriginal.Substring(0, i);
        }

        private static string hexcommandtoascii(string strhexcommand) {
            string strreturn = string.Empty;
            if (strhexcommand.Length > 0) {
                // Converts hex to ASCII except what is contained inside [...] tags
                //    which should remain hex already.
                bool infield = false;
                string temp = string.Empty;
                for (int i = 0; i < strhexcommand.Length; i++) {
                    if (strhexcommand.Substring(i, 1) == "[") {
                        strreturn += strhexcommand.Substring(i, 1);
                        temp = string.Empty;
                        infield = true;
                    } else if (strhexcommand.Substring(i, 1) == "]") {
                        strreturn += strhexcommand.Substring(i, 1);
                        temp = string.Empty;
                        infield = false;
                    } else if (infield) {            // Add chars between [] tags as is.
                        strreturn += strhexcommand.Substring(i, 1);
                    } else {            // Convert hex to ASCII outside of [] tags.
                        temp += strhexcommand.Substring(i, 1);
                        if (temp.Length == 2) {
                            // Non-hex digits throw FormatException here, which is not caught.
                            strreturn += Convert.ToChar(Convert.ToUInt32(temp.Substring(0, 2), 16)).ToString();
                            temp = string.Empty;
                        }
                    }
                }
            }
            return strreturn;
        }

        // Returns the requested part of a command with its control fields replaced by their values.
        public string GetDecodedCommandElement(int commandindex, CommandResponseType commandType = CommandResponseType.command, bool _AlreadyASCII = false) {
            // An out-of-range index gives a default element whose strings are null, and that
            // returns an empty string below.
            commandelement thiscommand = getcommand(commandindex);
            string strcommand = string.Empty;
            if (commandType == CommandResponseType.command) {
                strcommand = thiscommand.Command;
            }
            if (commandType == CommandResponseType.response) {
                strcommand = thiscommand.Response;
            }
            if (commandType == CommandResponseType.baud) {
                strcommand = thiscommand.BaudRate;
            }
            if (commandType == CommandResponseType.databits) {
                strcommand = thiscommand.DataBits;
            }
            if (commandType == CommandResponseType.parity) {
                strcommand = thiscommand.Parity;
            }
            if (commandType == CommandResponseType.stopbits) {
                strcommand = thiscommand.StopBits;
            }


            if (strcommand != null && strcommand.Trim() != string.Empty) {
                string strreturn = string.Empty;	// Command or response to be returned.


                // Do template transformations if necessary.
                // Find control fields in strcommand.
                // Replace with value from definedField.
                // Continue until a control field is no longer found.
                // Convert item's hex to ascii.
                if (fieldcount > 0) {
                    string stritem = strcommand;
                    // Each pass takes the text before the next "[" and the field value, then cuts
                    // through "]". For "0D[ID]0A" with ID=41 the result is "\r" + "41" + "\n". The
                    // field value is inserted exactly as stored, with no hex decoding.
                    while (stritem.Length > 0) {
                        int i = stritem.IndexOf("[");
                        if (i != -1) {
                            // Found beginning of control field; find end of control field.
                            int j = stritem.IndexOf("]", i);

                            // Extract the control field.  Now I have a field name, let's see 
                            // if we have stored the field name.  If we do, replace with the 
                            // field name value.

                            string strfieldname = stritem.Substring(i, (j - i + 1));
                            if (strfieldname.StartsWith("[")) {
                                strfieldname = strfieldname.Remove(0, 1);
                            }
                            if (strfieldname.EndsWith("]")) {
                                strfieldname = strfieldname.Remove(strfieldname.Length - 1, 1);
                            }

                            // Strip any prefix.
                            if (i != 0) {
                                // Only the part outside brackets is decoded. hexcommandtoascii is
                                // never given brackets on this path.
                                if (_AlreadyASCII) { strreturn += stritem.Substring(0, i); }
                                else { strreturn += hexcommandtoascii(stritem.Substring(0, i)); }
                            }
                            // Remove portion just searched through until the first hex field.
                            stritem = stritem.Remove(0, (j + 1));

                            // An unknown field name adds nothing, so the control field simply
                            // disappears from the output.
                            strreturn += getfieldvalue(strfieldname);
                            // No field in field list matches extracted control field.  Ignore control field.
                        } else {
                            // When no control field found, return hexcommandtoascii command.
                            if (_AlreadyASCII) { strreturn += stritem; }
                            else { strreturn += hexcommandtoascii(stritem); }

                            stritem = string.Empty;
                        }
                    } // while
                    return strreturn;
                } else {
                    if (_AlreadyASCII) { return strcommand; }
                    else { return hexcommandtoascii(strcommand); }
                } // (fieldcount > 0)
            }
            return string.Empty;
        }

        public commandelement getcommand(int commandindex) {
            if (commandindex < 0 || privatecommands.Count <= commandindex) {
                return new commandelement();
            } else {
                return (commandelement)privatecommands[commandindex];
            }
        }

        private bool extractdistinctfields(string sourcestring) {
            // Find all open controls
            // For each open control, find the next control, save as key in key, value dictionary.
            int[] oc = IndexOfAll(sourcestring, "[");
            int[] cc = IndexOfAll(sourcestring, "]");
            if ((oc == null) || (cc == null)) {
                return true; // no matches.
            }

            if ((oc.Count() == 0) && (cc.Count() == 0)) {
                return true; // no matches.
            }

            if (oc.Count() != cc.Count()) {
                return false; // ERROR:
            }


            for (int i = 0; i < oc.Count(); i++) {
                // A difference of 1 means "[]" with no name, and that fails the load. A negative
                // difference also fails here instead of reaching Substring.
                if ((cc[i] - oc[i]) > 1) {
                    string cf = sourcestring.Substring((oc[i] + 1), ((cc[i] - oc[i]) - 1));
                    bool found = false;
                    foreach (KeyValuePair<string, string> KVP in definedfields) {
                        if (KVP.Key == cf) {
                            found = true;
                            break;
                        }
                    }
                    if (!found) {
                        definedfields.Add(new KeyValuePair<string, string>(cf, string.Empty));
                    }
                } else {
                    // ERROR: one or more control fields have mismatched number of fields
                    return false;
                }
            }
            return true;
        }
        public bool load(string strfilename, bool _append = false) {
            ArrayList only_the_LDS_file_contents = new ArrayList();
            string strraw;
            string[] splitinput;
            char[] splitchar = { ' ' };
            if (!_append) {
                privatecommands.Clear();
                definedfields.Clear();
                fieldcount = 0;
            }
            if (System.IO.File.Exists(strfilename)) {
                System.IO.TextReader tr = System.IO.File.OpenText(strfilename);
                // Lines that are empty or only whitespace are skipped before indexing, so the
                // header positions count non-blank lines only.
                while (tr.Peek() != -1) {
                    strraw = tr.ReadLine();
                    if (strraw.Trim() != string.Empty) {
                        only_the_LDS_file_contents.Add(strraw);
                    }
                }
                tr.Close();
                // Four header lines come first: file version, description, config version and
                // serial settings. At least one command line must follow.
                if (only_the_LDS_file_contents.Count < 5) {
                    return false; //ERROR - LDS file does not have enough commands.
                }
                // The file version must be one of validversions; the other header values are not
                // checked.
                fileversion = stripcomment(only_the_LDS_file_contents[0].ToString());
                if (!validfileversion(fileversion)) {
                    return false; //ERROR - LDS file version is not supported.
                }
                description = stripcomment(only_the_LDS_file_contents[1].ToString());
                configversion = stripcomment(only_the_LDS_file_contents[2].ToString());
                // Tabs separate values as spaces do.
                splitinput = stripcomment(only_the_LDS_file_contents[3].ToString().Trim().Replace("\t", " ")).Split(splitchar, StringSplitOptions.RemoveEmptyEntries);

                if (!_append) {
                    // The settings line must have four tokens. An appended file keeps the serial
                    // settings of the first file.
                    if (splitinput.Length < 4) { return false; }
                    baudrate = splitinput[0];
                    databits = splitinput[1];
                    parity = splitinput[2];
                    stopbits = splitinput[3];
                }
                for (int i = 4; i < only_the_LDS_file_contents.Count; i++) {
                    splitinput = null;
                    splitinput = stripcomment(only_the_LDS_file_contents[i].ToString().Trim().Replace("\t", " ")).Split(splitchar, StringSplitOptions.RemoveEmptyEntries);
                    if (splitinput.Length < 2) {
                        return false;
                    }

                    // The Length counts include the keyword, so "CO" has a timeout and a command
                    // but no response. CO sets Response only when Length is 4, which this check
                    // rules out.
                    switch (splitinput[0].ToUpper().Trim()) {
                        case "CO":
                            if (splitinput.Length != 3) { return false; }
                            break;
                        case "CR":
                            if (splitinput.Length != 4) { return false; }
                            break;
                        case "CS":
                            if (splitinput.Length != 5) { return false; }
                            break;
                        case "CP":
                            if (splitinput.Length != 2) { return false; }
                            break;
                        case "SR":
                            if (splitinput.Length != 2) { return false; }
                            break;
                        case "DM":
                            if (splitinput.Length != 2) { return false; }
                            break;
                        case "CI":
                            if (splitinput.Length != 4) { return false; }
                            break;
                        // MB and unknown keywords skip length checking. An unknown keyword is
                        // still stored with commandtype CS, the enum default, and all fields null.
                        default:
                            break;
                    }

                    commandelement temp = new commandelement();
                    switch (splitinput[0].ToUpper().Trim()) {
                        case "CO":
                            temp.commandtype = CommandTypes.CO;
                            temp.CommandTimeout = splitinput[1].Trim().ToUpper();
                            temp.Command = splitinput[2].Trim().ToUpper();
                            if (splitinput.Length == 4) { temp.Response = splitinput[3].Trim().ToUpper(); }
                            break;
                        case "CR":
                            temp.commandtype = CommandTypes.CR;
                            temp.CommandTimeout = splitinput[1].Trim().ToUpper();
                            temp.Command = splitinput[2].Trim().ToUpper();
                            if (splitinput.Length == 4) { temp.Response = splitinput[3].Trim().ToUpper(); }
                            break;
                        case "CI":
                            temp.commandtype = CommandTypes.CI;
                            temp.CommandTimeout = splitinput[1].Trim().ToUpper();
                            temp.Command = splitinput[2].Trim().ToUpper();
                            if (splitinput.Length == 4) { temp.Response = splitinput[3].Trim().ToUpper(); }
                            break;
                        case "CS":
                            temp.commandtype = CommandTypes.CS;
                            temp.BaudRate = splitinput[1].Trim().ToUpper();
                            temp.DataBits = splitinput[2].Trim().ToUpper();
                            temp.Parity = splitinput[3].Trim().ToUpper();
                            temp.StopBits = splitinput[4].Trim().ToUpper();
                            break;
                        case "MB":
                            temp.commandtype = CommandTypes.MB;
                            temp.BaudRate = splitinput[1].Trim().ToUpper();
                            break;
                        case "CP":
                            temp.commandtype = CommandTypes.CP;
                            temp.CommandTimeout = splitinput[1].Trim().ToUpper();
                            break;
                        case "SR":
                            temp.commandtype = CommandTypes.SR;
                            temp.CommandTimeout = splitinput[1].Trim().ToUpper();
                            break;
                        case "DM":
                            temp.commandtype = CommandTypes.DM;
                            temp.CommandTimeout = splitinput[1].Trim().ToUpper();
                            break;
                        default:
                            break;
                    }
                    // Null parts return true from extractdistinctfields, because IndexOfAll
                    // returns null. A mismatch returns false from load partway through, leaving
                    // earlier commands and fields already added.
                    try {
                        if (!extractdistinctfields(temp.Command)) {
                            // ERROR - LDS file has wrong number of "[" and "]" in command.
                            return false;
                        }
                        if (!extractdistinctfields(temp.Response)) {
                            // ERROR - LDS file has wrong number of "[" and "]" in response.
                            return false;
                        }
                        if (!extractdistinctfields(temp.BaudRate)) {
                            // ERROR - LDS file has wrong number of "[" and "]" in baud rate.
                            return false;
                        }
                        if (!extractdistinctfields(temp.DataBits)) {
                            // ERROR - LDS file has wrong number of "[" and "]" in data bits.
                            return false;
                        }
                        if (!extractdistinctfields(temp.Parity)) {
                            // ERROR - LDS file has wrong number of "[" and "]" in parity.
                            return false;
                        }
                        if (!extractdistinctfields(temp.StopBits)) {
                            // ERROR - LDS file has wrong number of "[" and "]" in stop bits.
                            return false;
                        }
                    } catch (Exception) {
                        // Try to stay alive.
                    }
                    // Commands keep file order, and across appends getcommand indexes span all
                    // loaded files.
                    privatecommands.Add(temp);
                }
                numberofcommands = privatecommands.Count;
            } else {
                return false; //ERROR - LDS file does not exist.
            }
            // fieldcount is only refreshed on a successful load. An early false return leaves the
            // previous count.
            fieldcount = definedfields.Count();
            return true;
        }

        private string replacefield(string stroriginal, string strfieldname, string strnewvalue) {
            string returnstring = stroriginal;
            // The name is uppercased, matching the uppercased command text, but every occurrence
            // of the field is replaced in one Replace call. The loop runs again only if the new
            // value itself contains the field.
            string fieldname = strfieldname.ToUpper().Trim();
            while (returnstring.Contains("[" + fieldname + "]")) {
                returnstring = returnstring.Replace("[" + fieldname + "]", strnewvalue);
            }
            return returnstring;
        }
    }
}
