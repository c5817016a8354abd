using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Text;
using TelroLix.Extensions;

namespace daltaRa.Common
{
	/// <summary>
	/// Dictionary to store workflow data.
	/// </summary>
	public class wfDataDictionary : System.Collections.Generic.SortedDictionary<string, IwfData> , IDisposable
	{
		/// <summary>
		/// Constructor
		/// </summary>
		public wfDataDictionary():this (-1, -1,"")
		{
		}

		/// <summary>
		/// Constructor
		/// </summary>
		///<param name="groupNo">GroupNo</param>
		///<param name="taskNo">TaskNo</param>
		///<param name="taskID">TaskID</param>
		public wfDataDictionary(int groupNo, int taskNo, string taskID)
		{
			// The default constructor passes -1, -1 and an empty string. A dictionary built that
			// way reports those values in any wfException it throws.
			m_groupNo = groupNo;
			m_taskID = taskID;
			m_taskNo = taskNo;
		}

		#region Implementation - IDisposable

		/// <summary>
		/// Implement IDisposable
		/// </summary>
		/// <remarks>
		/// Do not make this method virtual.
		/// A derived class should not be able to override this method.
		/// </remarks>
		public void Dispose()
		{ 
			// Clears the entries and marks the object disposed. Calling Dispose again does nothing
			// because of the m_disposed check.
			Dispose(true);

			// This object will be cleaned up by the Dispose method.
			// Therefore, you should call GC.SupressFinalize to
			// take this object off the finalization queue 
			// and prevent finalization code for this object
			// from executing a second time.
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Implement IDisposable
		/// </summary>
		/// <remarks>
		/// Dispose(bool disposing) executes in two distinct scenarios.
		/// If disposing equals true, the method has been called directly
		/// or indirectly by a user's code. Managed and unmanaged resources
		/// can be disposed.
		/// If disposing equals false, the method has been called by the 
		/// runtime from inside the finalizer and you should not reference 
		/// other objects. Only unmanaged resources can be disposed.
		/// </remarks>
		protected virtual void Dispose(bool disposing)
		{
			// Check to see if Dispose has already been called.
			if(!m_disposed)
			{
				// Work is done only when disposing is true. The disposed flag is also set only on
				// that path.
				if (disposing)
				{
					// Clear removes the stored IwfData references. It does not dispose them.
					Clear();
					m_disposed = true;
				}
			}
		}//Dispose(bool disposing)
		#endregion //IDisposable
		/// <summary>
		/// Format strings for log and exception text. {0} is the key exactly as the caller passed
		/// it, before trimming.
		/// </summary>
		private const string K_INVALID_KEY = "Data Dictionary key not found : key={0}";
		private const string K_EMPTY_DATA = "Data Dictionary Empty Data Value : Key={0}";
		private int m_groupNo = -1;
		private string m_taskID = string.Empty;
		private int m_taskNo = -1;
		private bool m_disposed;

		/// <summary>
		/// GroupNo
		/// </summary>
		public int GroupNo
		{
			get
			{
				return m_groupNo;
			}
		}//GroupNo

		/// <summary>
		/// TaskNo
		/// </summary>
		public int TaskNo
		{
			get
			{
				return m_taskNo;
			}
		}//TaskNo

		/// <summary>
		/// Dictionary has data?
		/// </summary>
		///<param name="key">DictionaryKey</param>
		///<returns>If key is available returns a dat value</returns>
		public bool GetBool(EnumVarName key)
		{
			return GetBool(key.ToString());
		}

		/// <summary>
		/// Dictionary has data?
		/// </summary>
		///<param name="key">DictionaryKey</param>
		///<returns>If key is available returns a dat value</returns>
		public bool GetBool(string key)
		{
			// The one-argument getters treat a missing key as an error. They throw wfException,
			// which carries this dictionary's group, task number and task ID. The overloads with a
			// default value only log a warning and return the default.
			if (!Contains(key))
			{
				string message = string.Format(K_INVALID_KEY, key);
				SysDebug.WriteDebugWarning(message);
				throw new wfException(this.m_groupNo, this.m_taskNo, this.m_taskID, message);
			}
			// The key is known to exist at this point. The false default can still be returned if
			// the stored value is null or empty.
			return GetBool(key, false);
		}

		/// <summary>
		/// Dictionary has data?
		/// </summary>
		///<param name="key">DictionaryKey</param>
		///<param name="defaultValue">Default Value</param>
		///<returns>If key is available returns a dat value</returns>
		public bool GetBool(EnumVarName key, bool defaultValue)
		{
			return GetBool(key.ToString(), defaultValue);
		}
		/// <summary>
		/// Dictionary has data?
		/// </summary>
		///<param name="key">DictionaryKey</param>
		///<param name="defaultValue">Default Value</param>
		///<returns>If key is available returns a dat value</returns>
		public bool GetBool(string key, bool defaultValue)
		{
			// Lookup trims the key, but stored keys are not trimmed by this class. An entry added
			// with surrounding spaces can never be found.
			bool result = defaultValue;
			IwfData wfdata = null;
			if (!TryGetValue(UnifyKey(key), out wfdata))
			{
				SysDebug.WriteDebugWarning(string.Format(K_INVALID_KEY, key));
				return result;
			}
			// An empty value is logged as an error and returns the default instead of trying to
			// convert. Conversion is attempted only for non-empty text.
			if (string.IsNullOrEmpty(wfdata.Value))
			{
				SysDebug.WriteDebugError(string.Format(K_EMPTY_DATA, key));
				return result;
			}
			// The text is parsed with ToBoolean from the TelroLix.Extensions library. Text it
			// cannot parse fails there, not here.
			result = wfdata.Value.ToBoolean();
			return result;
		}

		/// <summary>
		/// Dictionary has data?
		/// </summary>
		///<returns>If key is available returns a dat value</returns>
		public double GetDouble(EnumVarName key)
		{
			return GetDouble(key.ToString());
		}

		/// <summary>
		/// Dictionary has data?
		/// </summary>
		///<param name="key">DictionaryKey</param>
		///<returns>If key is available returns a dat value</returns>
		public double GetDouble(string key)
		{
			if (!Contains(key))
			{
				string message = string.Format(K_INVALID_KEY, key);
				SysDebug.WriteDebugWarning(message);
				throw new wfException(this.m_groupNo, this.m_taskNo, this.m_taskID, message);
			}
			// The key exists, so 0 is returned only when the stored value is empty.
			return GetDouble(key, 0);
		}

		/// <summary>
		/// Dictionary has data?
		/// </summary>
		///<param name="key">DictionaryKey</param>
		///<param name="defaultValue">Default Value</param>
		///<returns>If key is available returns a dat value</returns>
		public double GetDouble(EnumVarName key, double defaultValue)
		{
			return GetDouble(key.ToString(), defaultValue);
		}

		/// <summary>
		/// Dictionary has data?
		/// </summary>
		///<param name="key">DictionaryKey</param>
		///<param name="defaultValue">Default Value</param>
		///<returns>If key is available returns a dat value</returns>
		public double GetDouble(string key, double defaultValue)
		{
			double result = defaultValue;
			IwfData wfdata = null;
			if (!TryGetValue(UnifyKey(key), out wfdata))
			{
				SysDebug.WriteDebugWarning(string.Format(K_INVALID_KEY, key));
				return result;
			}
			if (string.IsNullOrEmpty(wfdata.Value))
			{
				SysDebug.WriteDebugError(string.Format(K_EMPTY_DATA, key));
				return result;
			}
			result = Convert.ToDouble(wfdata.Value);
			return result;
		}



        public int GetInt32(EnumVarName key)
        {
            return GetInt32(key.ToString());
        }

        public int GetInt32(string key)
        {
            if (!Contains(key))
            {
                string message = string.Format(K_INVALID_KEY, key);
                SysDebug.WriteDebugWarning(message);
                throw new wfException(this.m_groupNo, this.m_taskNo, this.m_taskID, message);
            }
            // As with the other typed getters, 0 is returned only when the stored value is empty.
            return GetInt32(key, 0);
        }
        public int GetInt32(EnumVarName key, int defaultValue)
        {
            return GetInt32(key.ToString(), defaultValue);
        }

        public int GetInt32(string key, int defaultValue)
        {
            int result = defaultValue;
            IwfData wfdata = null;
            if (!TryGetValue(UnifyKey(key), out wfdata))
            {
                SysDebug.WriteDebugWarning(string.Format(K_INVALID_KEY, key));
                return result;
            }
            if (string.IsNullOrEmpty(wfdata.Value))
            {
                SysDebug.WriteDebugError(string.Format(K_EMPTY_DATA, key));
                return result;
            }
            // Convert.ToInt32 on a string rejects fractional text. For example, "2.5" throws
            // FormatException, and values outside the int range throw OverflowException.
            result = Convert.ToInt32(wfdata.Value);
            return result;
        }

        /// <summary>
		/// Dictionary has data?
		/// </summary>
		///<returns>If key is available returns a dat value</returns>
		public float GetSingle(EnumVarName key)
		{
			return GetSingle(key.ToString());
		}

		/// <summary>
		/// Dictionary has data?
		/// </summary>
		///<param name="key">DictionaryKey</param>
		///<returns>If key is available returns a dat value</returns>
		public float GetSingle(string key)
		{
			if (!Contains(key))
			{
				string message = string.Format(K_INVALID_KEY, key);
				SysDebug.WriteDebugWarning(message);
				throw new wfException(this.m_groupNo, this.m_taskNo, this.m_taskID, message);
			}
			return GetSingle(key, 0);
		}

		/// <summary>
		/// Dictionary has data?
		/// </summary>
		///<param name="key">DictionaryKey</param>
		///<param name="defaultValue">Default Value</param>
		///<returns>If key is available returns a dat value</returns>
		public float GetSingle(EnumVarName key, float defaultValue)
		{
			return GetSingle(key.ToString(), defaultValue);
		}

		/// <summary>
		/// Dictionary has data?
		/// </summary>
		///<param name="key">DictionaryKey</param>
		///<param name="defaultValue">Default Value</param>
		///<returns>If key is available returns a dat value</returns>
		public float GetSingle(string key, float defaultValue)
		{
			float result = defaultValue;
			IwfData wfdata = null;
			if (!TryGetValue(UnifyKey(key), out wfdata))
			{
				SysDebug.WriteDebugWarning(string.Format(K_INVALID_KEY, key));
				return result;
			}
			if (string.IsNullOrEmpty(wfdata.Value))
			{
				SysDebug.WriteDebugError(string.Format(K_EMPTY_DATA, key));
				return result;
			}
			// Convert.ToSingle also uses the current culture. Values outside the float range throw
			// OverflowException.
			result = Convert.ToSingle(wfdata.Value);
			return result;
		}

		/// <summary>
		/// Dictionary has data?
		/// </summary>
		///<param name="key">DictionaryKey</param>
		///<returns>If key is available returns a dat value</returns>
		public string GetString(EnumVarName key)
		{
			return GetString(key.ToString());
		}

		/// <summary>
		/// Dictionary has data?
		/// </summary>
		///<param name="key">DictionaryKey</param>
		///<returns>If key is available returns a dat value</returns>
		public string GetString(string key)
		{
			
			// Same contract as the other typed getters: a missing key throws, while an existing
			// key with an empty value returns string.Empty.
			if(!this.Contains(key))
			{
				string message = string.Format(K_INVALID_KEY,key);
				SysDebug.WriteDebugWarning(message);
				throw new wfException (this.m_groupNo,this.m_taskNo, this.m_taskID,message);
			}
			return GetString(key,string.Empty);
		}

		/// <summary>
		/// Dictionary has data?
		/// </summary>
		///<param name="key">DictionaryKey</param>
		///<param name="defaultValue">Default Value</param>
		///<returns>If key is available returns a dat value</returns>
		public string GetString(EnumVarName key, string defaultValue)
		{
			return GetString(key.ToString(),defaultValue);
		}

		/// <summary>
		/// Dictionary has data?
		/// </summary>
		///<param name="key">DictionaryKey</param>
		///<param name="defaultValue">Default Value</param>
		///<returns>If key is available returns a dat value</returns>
		public string GetString(string key, string defaultValue)
		{
			string result = defaultValue;
			
			IwfData wfdata=null;
			if (!TryGetValue(UnifyKey( key),out wfdata))
			{
				SysDebug.WriteDebugWarning(string.Format(K_INVALID_KEY,key));
				return result;
			} 
			// Unlike the numeric and bool getters, an empty string value is not logged. It simply
			// returns the default.
			if (string.IsNullOrEmpty(wfdata.Value))
			{
				return result; 
			} 
			result = wfdata.Value;
			return result;
		}

		/// <summary>
		/// Dictionary has data?
		/// </summary>
		///<param name="key">DictionaryKey</param>
		///<returns>If key is available returns a dat value</returns>
		private bool Contains(string key)
		{
			// Uses the same trimming as the getters, so the existence check and the lookup always
			// agree.
			return this.ContainsKey(UnifyKey(key));
		}

		private string UnifyKey(string key)
		{
			// Only leading and trailing white space is removed; case is kept. " Volume " and
			// "Volume" match, but "volume" does not. A null key throws NullReferenceException
			// here.
			return key.Trim();
		}

	}//wfDictionary

	/// <summary>
	/// Workflow event arguments
	/// </summary>
	public class wfEventArgs : EventArgs
	{
		private string m_text = string.Empty;

		/// <summary>
		/// Constructor
		/// </summary>
		///<param name="text">Message text</param>
		public wfEventArgs(string text)
		{
			// The text is stored as given, including null. The parameterless constructor leaves it
			// empty instead.
			m_text = text;
		}//New

		/// <summary>
		/// Constructor
		/// </summary>
		public wfEventArgs()
		{
		} //New

		// MESSAGE - command to be passed to UI
		/// <summary>
		/// Message text
		/// </summary>
		public string Text
		{
			set
			{
				m_text = value;
			} 
			get
			{
				return m_text;
			} 
		}
	}

   
    /// <summary>
    /// Workflow exception
    /// </summary>
    public class wfException : Exception
    {
        private string m_taskID = string.Empty;
        private int m_groupNo = -1;
        private int m_taskNo = -1;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="message"></param>
        public wfException(string message)
            : base(message)
        {
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="groupNo"></param>
        /// <param name="taskNo"></param>
        /// <param name="message"></param>
        public wfException(int groupNo, int taskNo, string message)
            : base(message)
        {
            m_groupNo = groupNo;
            m_taskNo = taskNo;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="groupNo"></param>
        /// <param name="taskNo"></param>
        /// <param name="taskID"></param>
        /// <param name="message"></param>
        public wfException(int groupNo, int taskNo, string taskID, string message)
            : base(message)
        {
            m_taskID = taskID;
            m_groupNo = groupNo;
            m_taskNo = taskNo;
        }

        /// <summary>
        /// TaskID
        /// </summary>
        public string TaskID
        {
            get
            {
                return m_taskID;
            }
            set
            {
                m_taskID = value;
            }
        }

        /// <summary>
        /// Group No
        /// </summary>
        public int GroupNo
        {
            get
            {
                return m_groupNo;
            }
            set
            {
                m_groupNo = value;
            }
        }
        public int TaskNo
        {
            get
            {
                return m_taskNo;
            }
            set
            {
                m_taskNo = value;
            }
        }

    } //wfException

    /// <summary>
    /// Workflow exception
    /// </summary>
    public class wfToolRecoveryException : Exception
    {
        /// <summary>
        /// Carries only the fixed message "Workflow Cancelled". It is a separate exception type so
        /// that callers can tell a cancel apart from a wfException.
        /// </summary>
        public wfToolRecoveryException():base("Workflow Cancelled")
        {
           
        }

    }

    #region Process Clocks


    public class wfGraphicPositionEventArgs : wfGraphicEventArgs
    {

        public wfGraphicPositionEventArgs()
        {
            // Sets its own command ID, so routing a position update needs no further setup.
            GraphicMessageID = EnumGraphicCommandID.SamplerPosition;
        }


        public double F { get; set; }

        public override string ToString()
        {
            // F is not included in this text, even though it is a property. Each value is shown
            // with two decimals, for example X = 3.14159 becomes "X=3.14".
            return String.Format("X={0:#0.00} Y={1:#0.00} Z={2:#0.00} P={3:#0.00}, S={4:#0.00}", X, Y, Z, P,S);
        }
        public double P { get; set; }
        public double S { get; set; }

        public double X { get; set; }

        public double Y { get; set; }

        public double Z { get; set; }
    }


    #endregion

    /// <summary>
    /// Static routing of display commands and messages from the workflow to the interface. Handlers
    /// always receive null as the sender.
    /// </summary>
    public class wfGraphicRouter
    {

        /// <summary>
        /// These are static events, so subscribers stay attached for the whole process until they
        /// unsubscribe.
        /// </summary>
        public static event EventHandler<wfGraphicEventArgs> Commands;
        public static event EventHandler<wfGraphicEventArgs> MessageCommands;
        private static Object m_syncRoot = new Object();

        // message commands
        /// <summary>
        /// Message commands
        /// </summary>
        ///<param name="args"></param>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void FireMessageCommand(wfGraphicEventArgs args)
        {
            // Any exception from a message handler is swallowed here. The caller cannot see it,
            // and later handlers in the chain are skipped.
            try
            {
                if (MessageCommands != null)
                {
                    MessageCommands(null, args);
                }
            }
            catch (Exception)
            {
            }
        }

        // MESSAGE
        /// <summary>
        /// Command Callback Set?
        /// </summary>
        ///<returns>If Command Callback Set returns true else returns false </returns>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public static bool CallbackSet()
        {
            // Reports only whether a Commands subscriber exists. FireCommand can still drop a
            // command while validation is running.
            if (Commands == null)
                return false;
            else
                return true;
        }//CallbackSet

        /// <summary>
        /// Message commands
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        public static void FireCommand(wfGraphicEventArgs args)
        {
            try
            {
                // While AppGlobals.validateVolumes or AppGlobals.validateMoves is set, commands
                // are dropped without notice. They are not queued, so the interface misses those
                // updates.
                if (Commands != null && !AppGlobals.validateVolumes && (!AppGlobals.validateMoves))
                {
                    // In single-thread mode the handlers run on the caller's thread, inside this
                    // method's lock, before it returns.
                    if (!Status.MultiThreadMode)
                    {
                        Commands(null, args);
                    }
                    else
                    {
                        // The delegate is copied before the task starts. The task then calls the
                        // subscribers present at this moment, even if Commands changes before it
                        // runs.
                        EventHandler<wfGraphicEventArgs> handler = Commands;
                        // In multi-thread mode this method returns without waiting for the task.
                        // Exceptions thrown inside the task are not caught by the surrounding try,
                        // and the order between separately started tasks is not guaranteed.
                        System.Threading.Tasks.Task task = new System.Threading.Tasks.Task(() => { handler(null, args); });
                        task.Start();
                    }
                }
            }
            catch (Exception)
            {
            }
        }//CallbackSet

        /// <summary>
        /// Graphic Command
        /// </summary>
        ///<param name="commandID">Graphic Command ID</param>
        public static void FireCommand(EnumGraphicCommandID commandID)
        {
            // An empty string is passed as the single argument, so Args holds one empty element
            // rather than being null.
            FireCommand(commandID, string.Empty);
        }
        //Graphic Command
        /// <summary>
        /// Graphic Command
        /// </summary>
        ///<param name="commandID">Graphic Command ID</param>
        ///<param name="strArgs">strArgs</param>
        public static void FireCommand(EnumGraphicCommandID commandID, string strArgs)
        {
            try
            {
                // Goes through the synchronized overload, so the validation checks and the
                // threading rules apply here as well.
                wfGraphicRouter.FireCommand(new wfGraphicEventArgs(commandID, strArgs));
            }
            catch (Exception)
            {
            }
        }//FireCommand

        /// <summary>
        /// Graphics Args
        /// </summary>
        ///<param name="commandID">Graphic Command ID</param>
        ///<param name="strArgs">strArgs</param>
        ///<returns>Returns Graphics EventArgs</returns>
        public static wfGraphicEventArgs GraphicsArgs(EnumGraphicCommandID commandID, string strArgs)
        {
            // Only builds the arguments and does not fire them. The caller decides where to send
            // them.
            return new wfGraphicEventArgs(commandID, strArgs);
        }//FireCommand



	
	}

	// GRAPHIC
	/// <summary>
	/// Graphic command
	/// </summary>
	public class wfGraphicEventArgs : EventArgs
	{
        /// <summary>
        /// Used to store Graphic GUI Message
        /// </summary>
        protected EnumGraphicCommandID m_graphicMessageID;
		/// <summary>
		/// Null when a constructor without arguments was used. GetArgs handles that case.
		/// </summary>
		private string[] m_args;

		/// <summary>
		/// Constructor
		/// </summary>
		public wfGraphicEventArgs()
		{
		} //New()

		/// <summary>
		/// Constructor
		/// </summary>
		///<param name="graphicMessageID">graphicMessageID</param>
		public wfGraphicEventArgs(EnumGraphicCommandID graphicMessageID)
		{
			m_graphicMessageID = graphicMessageID;
		} //wfGraphicEventArgs(graphicMessageID)


		/// <summary>
		/// Constructor
		/// </summary>
		///<param name="graphicMessageID">Enum Graphic Command</param>
		///<param name="args">Arguments</param>
		public wfGraphicEventArgs(EnumGraphicCommandID graphicMessageID, params string [] args)
		{
			m_graphicMessageID = graphicMessageID;
			// The array is stored by reference. Changing it afterwards changes what the handlers
			// see.
			m_args = args;
		} //wfGraphicEventArgs(graphicMessageID, _graphicArgs)


        // Common GUI

        /// <summary>
        /// Graphic Message ID
        /// </summary>
		public EnumGraphicCommandID GraphicMessageID
		{
			set
			{
				m_graphicMessageID = value;
			} 
			get
			{
				return m_graphicMessageID;
			} 
		} //GraphicMessageID

        /// <summary>
        /// Args
        /// </summary>
		public string[] Args
		{
			set
			{
				m_args = value;
			} 
			get
			{
				return m_args;
			} 
        } //Args

        
        /// <summary>
        /// Joins the arguments with commas and no spaces. For example, {"a","b"} gives "a,b". A
        /// null array gives "", and null elements become empty entries.
        /// </summary>
        public string GetArgs()
        {
            StringBuilder sb = new StringBuilder();
            if (m_args == null)
            {
                return sb.ToString();
            }
            for (int i = 0; i < m_args.Length; i++)
            {
                if (i != 0)
                {
                    sb.Append(",");
                }
                sb.Append( m_args[i]);
            }
            return sb.ToString();
        }

		/// <summary>
		/// To string
		/// </summary>
		/// <returns>returns Graphics GUI Command ID and Args</returns>
		public override string ToString()
		{
            return String.Format("ID={0} Args={1}", m_graphicMessageID, GetArgs());
        } //ToString()

	}//wfGraphicEventArgs : EventArgs

	// MESSAGE (FOR GUI)
	/// <summary>
	/// Message Dialog
	/// </summary>
	public class wfMessageDialogEventArgs : wfMessageEventArgs
	{
		private EnumMessageDialogType m_messageDialogType;

		/// <summary>
		/// Constructor
		/// </summary>
		public wfMessageDialogEventArgs()
		{
			// Always sets ShowMessageDialog as the message ID, so a handler can recognise a dialog
			// request by its ID.
			MessageID = EnumMessageID.ShowMessageDialog;
		}

		/// <summary>
		/// Message command type
		/// </summary>
		public EnumMessageDialogType MessageType
		{
			set
			{
				m_messageDialogType = value;
			}
			get
			{
				return m_messageDialogType;
			}
		}
	}
}
