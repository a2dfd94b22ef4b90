/*
 * Wraps the native devconfiglib.dll exports for managed callers: devconfigcalls declares the
 * stdcall P/Invoke entry points, and devconfig exposes static methods that marshal strings, call
 * them and hand back the native int code, whose known values are listed in returntype. Text
 * results come back in two steps: a call such as get_setting, make_summary or list_serial_ports
 * must first succeed, and then the text it left in a native buffer is read through
 * devconfig_get_buffer(0). No managed state is kept between calls, and returntype names
 * session_already_open and session_not_open as codes.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace devconfiglibClr
{
    /// <summary>
    /// Raw P/Invoke declarations; string arguments are passed as byte pointers to null-terminated
    /// ANSI text that the caller allocates and frees.
    /// </summary>
    internal class devconfigcalls
    {
        /// <summary>
        /// Returns only a status code; listandgetserialports reads the port list from the shared
        /// buffer afterward.
        /// </summary>
        [DllImport("devconfiglib.dll", CallingConvention = CallingConvention.StdCall)]
        public static extern int devconfig_list_serial_ports();

        /// <summary>
        /// establishes a communication session
        /// </summary>


        [DllImport("devconfiglib.dll", CallingConvention = CallingConvention.StdCall)]
        unsafe public static extern int devconfig_open(byte* serial_port_name, int baud_rate);

        /// <summary>
        /// same as above except can also specify the the pakbus address
        /// </summary>


        [DllImport("devconfiglib.dll", CallingConvention = CallingConvention.StdCall)]
        unsafe public static extern int devconfig_open_pakbus(byte* serial_port_name, int baud_rate, int pakbus_address);

        /// <summary>
        /// returns a pointer to a buffer that can be used to query values
        /// </summary>
        /// <returns>a pointer to a buffer where the data can be written to</returns>

		
        [DllImport("devconfiglib.dll", CallingConvention=CallingConvention.StdCall)]
        public static extern System.IntPtr devconfig_get_buffer (uint buff_len);

        /// <summary>
        /// re-gathers the configuration data from the device
        /// </summary>


        [DllImport("devconfiglib.dll", CallingConvention=CallingConvention.StdCall)]
        public static extern int devconfig_refresh ();

        /// <summary>
        /// regenerates the xml summarty buffer
        /// </summary>


        [DllImport("devconfiglib.dll", CallingConvention = CallingConvention.StdCall)]
        public static extern int devconfig_make_summary();
        
        /// <summary>
        /// returns setting_id in the buffer buf
        /// </summary>
        [DllImport("devconfiglib.dll", CallingConvention = CallingConvention.StdCall)]
        public static extern int devconfig_get_setting (int setting_id, int translate);
        
        /// <summary>
        /// replaces the setting value with the ID setting_id
        /// </summary>

        [DllImport("devconfiglib.dll", CallingConvention=CallingConvention.StdCall)]
        unsafe public static extern int devconfig_set_setting (int setting_id, byte* value, int translate);

        /// <summary>
        /// erases the changes accumulated durring the current session
        /// </summary>


        [DllImport("devconfiglib.dll", CallingConvention=CallingConvention.StdCall)]
        public static extern int devconfig_revert();

        /// <summary>
        /// commits the current session operations to the device
        /// </summary>

        [DllImport("devconfiglib.dll", CallingConvention = CallingConvention.StdCall)]
        public static extern int devconfig_commit();

        /// <summary>
        /// same as revert
        /// </summary>


        [DllImport("devconfiglib.dll", CallingConvention=CallingConvention.StdCall)]
        public static extern int devconfig_cancel ();

        /// <summary>
        /// prepares the firmware image
        /// </summary>

        [DllImport("devconfiglib.dll", CallingConvention = CallingConvention.StdCall)]
        unsafe public static extern int devconfig_prepare_srecord_image(byte* dest_file_name, byte* source_file_name);
    }

    /// <summary>
    /// Static facade over devconfigcalls; methods return native codes as plain ints, which callers
    /// compare against returntype values.
    /// </summary>
    public class devconfig
    {
        /// <summary>
        /// Success is 1, failures are negative, and 0 (unknown_error) is also what the wrappers
        /// return when the native call throws.
        /// </summary>
        public enum returntype : int
        {

            /// <summary>
            /// Each Description attribute holds display text for its code.
            /// </summary>
            [Description("Unknown Error")]
            unknown_error = 0,
            [Description("Success")]
            success = 1,
            [Description("Cannot Open Port")]
            cannot_open_port = -1,
            [Description("Unknown Device Type")]
            unknown_device_type = -2,
            [Description("Communication Failed")]
            communication_failed = -3,
            [Description("Session Already Open")]
            session_already_open = -4,
            [Description("Session Not Open")]
            session_not_open = -5,
            [Description("Invalid Setting ID")]
            invalid_setting_id = -6,
            [Description("Invalid Setting Syntax")]
            invalid_setting_syntax = -7,
            [Description("Invalid XML")]
            invalid_xml = -8,
        }

        /// <summary>
        /// Holds a code with the text fetched for it; value stays empty unless returncode equals
        /// success.
        /// </summary>
        public struct result
        {
            public int returncode;
            public string value;
        }
    
        /// <summary>
        /// Copies portname into unmanaged ANSI memory, passes its pointer to devconfig_open with
        /// the baud rate, then frees the copy.
        /// </summary>
        public static int open(String portname, int baudrate)
        {
            // Stays unknown_error if the native call throws, because the catch below swallows the
            // exception.
            int returnCode = (int)returntype.unknown_error;
            try
            {
                IntPtr ptr = Marshal.StringToHGlobalAnsi(portname);
                unsafe
                {
                    returnCode = devconfigcalls.devconfig_open((byte*)ptr, baudrate);
                }
                // Freed only after the native call has returned, since the pointer is read during
                // the call.
                Marshal.FreeHGlobal(ptr);
            }
            catch (Exception eX)
            {
            }

            return returnCode;
        }

        /// <summary>
        /// Same marshalling as the two-argument open, but calls devconfig_open_pakbus so a PakBus
        /// address can be given too.
        /// </summary>
        public static int open(String portname, int baudrate, int pakbusaddress)
        {
            int returnCode = (int)returntype.unknown_error;
            try
            {
                IntPtr ptr = Marshal.StringToHGlobalAnsi(portname);
                unsafe
                {
                    returnCode = devconfigcalls.devconfig_open_pakbus((byte*)ptr, baudrate, pakbusaddress);
                }
                Marshal.FreeHGlobal(ptr);
            }
            catch (Exception eX)
            {
            }

            return returnCode;
        }

        /// <summary>
        /// Asks the native side to place the setting in its buffer, then reads that buffer only on
        /// success; translate is passed through unchanged and defaults to 0.
        /// </summary>
        public static result getsetting(int setting_id, int translate = 0)
        {
            result _result = new result();
            _result.returncode = (int)returntype.unknown_error;
            _result.value = string.Empty;
            try
            {
                _result.returncode = devconfigcalls.devconfig_get_setting(setting_id, translate);
                // For example a return of -5 (session_not_open) skips the read, giving returncode
                // -5 and an empty value.
                if (_result.returncode == (int)returntype.success)
                {
                    // Called with length 0 only to obtain the buffer pointer; the text is read up
                    // to its first null byte.
                    _result.value = Marshal.PtrToStringAnsi(devconfigcalls.devconfig_get_buffer(0));
                }
            }
            catch (Exception eX)
            {
            }
            return _result;
        }

        /// <summary>
        /// Marshals setting_value as ANSI like open, then returns the native code from
        /// devconfig_set_setting.
        /// </summary>
        public static int setsetting(int setting_id, string setting_value, int translate = 0)
        {
            int returnCode = (int)returntype.unknown_error;
            try
            {
                IntPtr ptr = Marshal.StringToHGlobalAnsi(setting_value);
                unsafe
                {
                    returnCode = devconfigcalls.devconfig_set_setting(setting_id, (byte*)ptr, translate);
                }
                Marshal.FreeHGlobal(ptr);
            }
            catch (Exception eX)
            {
            }

            return returnCode;
        }

        /// <summary>
        /// These pass-through wrappers have no try/catch, so an exception from the native call,
        /// such as a failure to load the DLL, reaches the caller instead of turning into
        /// unknown_error.
        /// </summary>
        public static int commit()
        {
            return devconfigcalls.devconfig_commit();
        }

        public static int cancel()
        {
            return devconfigcalls.devconfig_cancel();
        }

        public static int revert()
        {
            return devconfigcalls.devconfig_revert();
        }

        public static int refresh()
        {
            return devconfigcalls.devconfig_refresh();
        }

        public static int makeXMLsummary()
        {
            return devconfigcalls.devconfig_make_summary();
        }

        /// <summary>
        /// Returns whatever text the most recent buffer-filling call left; an exception during the
        /// read yields an empty string.
        /// </summary>
        public static String getbuffer()
        {
            string valuestring = string.Empty;
            try
            {
                valuestring = Marshal.PtrToStringAnsi(devconfigcalls.devconfig_get_buffer(0));
            }
            catch (Exception)
            {
            }
            return valuestring;
        }

        /// <summary>
        /// Builds the XML summary and reads it from the buffer; any code other than success gives
        /// an empty string and the code itself is not returned.
        /// </summary>
        public static string makeandgetXMLsummary()
        {
            if (makeXMLsummary() == (int)returntype.success)
                return getbuffer();
            return string.Empty;
        }

        public static int listserialports()
        {
            return devconfigcalls.devconfig_list_serial_ports();
        }

        /// <summary>
        /// Same two-step pattern as makeandgetXMLsummary: the list is read from the buffer only
        /// after a success code, otherwise an empty string is returned.
        /// </summary>
        public static String listandgetserialports()
        {
            if (listserialports() == (int)returntype.success)
                return getbuffer();
            return string.Empty;
        }
    }
}
