using System;
using System.Collections.Generic;
using System.Globalization;
using daltaRa.Common;

namespace daltaRa.Tasks.Common
{
    /// <summary>
    /// One setting of a workflow task as the editor shows it: its name, type, label, limits or
    /// list of options, units, position in the editor (FunctionIndex) and current value. The value
    /// is kept as text; SingleValue, IntegerValue and BoolValue read it as numbers or flags.
    /// </summary>
    public class wfTaskVariable
    {
        #region Constructors

        /// <summary>
        /// A heading or a plain text setting. For a heading, argsindex names the setting whose value
        /// is shown beside it; for a text setting it is the default text.
        /// </summary>
        public wfTaskVariable(object name, EnumDataType dataType, string caption, object argsindex, decimal height)
        {
            Init(name, dataType, caption, string.Empty, height, false, -1);
            Display = Convert.ToString(argsindex, CultureInfo.InvariantCulture);
            if (argsindex is string)
            {
                DefaultValue = (string)argsindex;
                Value = DefaultValue;
            }
        }

        /// <summary>
        /// A choice from the '|'-separated options, for example "Yes|No".
        /// </summary>
        public wfTaskVariable(object name, EnumDataType dataType, string caption, string options, string defaultValue, string units = "", decimal height = 0, bool withLogic = false, bool isLocked = false)
        {
            Init(name, dataType, caption, units, height, withLogic, -1);
            IsDisabled = isLocked;
            ListData = options;
            DefaultValue = defaultValue ?? string.Empty;
            Value = DefaultValue;
        }

        /// <summary>
        /// A value between minvalue and maxvalue. The default may be a number or a text such as
        /// "Auto Low". A locked setting is shown but cannot be edited.
        /// </summary>
        public wfTaskVariable(object name, EnumDataType dataType, string caption, object minvalue, object maxvalue, object defaultValue, string units = "", decimal height = 0, bool withLogic = false, int decimals = -1, bool isLocked = false)
        {
            Init(name, dataType, caption, units, height, withLogic, decimals);
            IsDisabled = isLocked;
            LowRange = ToText(minvalue);
            HighRange = ToText(maxvalue);
            DefaultValue = ToText(defaultValue);
            Value = DefaultValue;
        }

        /// <summary>
        /// A value between minvalue and maxvalue shown with the given number of decimals.
        /// </summary>
        public wfTaskVariable(object name, EnumDataType dataType, int decimals, string caption, object minvalue, object maxvalue, object defaultValue, string units = "", decimal height = 0, bool withLogic = false)
            : this(name, dataType, caption, minvalue, maxvalue, defaultValue, units, height, withLogic, decimals)
        {
        }

        private void Init(object name, EnumDataType dataType, string caption, string units, decimal height, bool withLogic, int decimals)
        {
            Name = Convert.ToString(name, CultureInfo.InvariantCulture);
            Tag = Name;
            DataType = dataType;
            Label = caption ?? string.Empty;
            Units = units ?? string.Empty;
            FunctionIndex = height;
            WithLogic = withLogic;
            Decimals = decimals;
        }

        private static string ToText(object value)
        {
            return Convert.ToString(value, CultureInfo.InvariantCulture) ?? string.Empty;
        }

        #endregion

        #region Description

        public string Name { get; set; }
        public EnumDataType DataType { get; set; }
        public string Label { get; set; }
        public string Units { get; set; }

        /// <summary>
        /// Position in the editor: the whole part is the settings group, the fraction orders the
        /// settings within it.
        /// </summary>
        public decimal FunctionIndex { get; set; }
        public int FunctionGroup { get { return (int)Math.Floor(FunctionIndex); } }

        /// <summary>
        /// Decimals shown when editing; -1 leaves the editor's default.
        /// </summary>
        public int Decimals { get; set; }

        /// <summary>
        /// A change of this setting changes which other settings apply.
        /// </summary>
        public bool WithLogic { get; set; }

        /// <summary>
        /// For a heading, the name of the setting whose value is shown beside it.
        /// </summary>
        public object Display { get; set; }
        public object Tag { get; set; }
        public string RecommendedValue { get; set; } = string.Empty;

        /// <summary>
        /// Index of this setting in its task's list, and of the heading of its group.
        /// </summary>
        public int VarIndex { get; set; } = -1;
        public int HeaderIndex { get; set; } = -1;

        public bool IsHidden { get; set; }
        public bool IsDisabled { get; set; }
        public bool IsExpanded { get; set; }
        public int EditGroup { get; set; }
        public bool HasChanges { get; set; }

        #endregion

        #region Options and limits

        private List<string> m_data = new List<string>();

        /// <summary>
        /// The options of a list setting.
        /// </summary>
        public List<string> Data
        {
            get { return m_data; }
            set { m_data = value ?? new List<string>(); }
        }

        /// <summary>
        /// The options as one '|'-separated text.
        /// </summary>
        public string ListData
        {
            get { return string.Join("|", m_data); }
            set { m_data = new List<string>(string.IsNullOrEmpty(value) ? new string[0] : value.Split('|')); }
        }

        public string LowRange { get; set; } = string.Empty;
        public string HighRange { get; set; } = string.Empty;

        public string Range
        {
            get { return (LowRange == string.Empty && HighRange == string.Empty) ? string.Empty : string.Format("{0} - {1}", LowRange, HighRange); }
        }

        public float SingleLow { get { return ToSingle(LowRange); } }
        public float SingleHigh { get { return ToSingle(HighRange); } }
        public int IntegerLow { get { return ToInteger(LowRange); } }
        public int IntegerHigh { get { return ToInteger(HighRange); } }

        #endregion

        #region Value

        private string m_value = string.Empty;

        public string Value
        {
            get { return m_value; }
            set { m_value = value ?? string.Empty; }
        }

        public string DefaultValue { get; set; } = string.Empty;
        public string UndoValue { get; set; } = string.Empty;

        public string StringValue { get { return Value; } set { Value = value; } }
        public float SingleValue { get { return ToSingle(Value); } set { Value = value.ToString(CultureInfo.InvariantCulture); } }
        public float FloatValue { get { return SingleValue; } set { SingleValue = value; } }
        public int IntegerValue { get { return ToInteger(Value); } set { Value = value.ToString(CultureInfo.InvariantCulture); } }

        /// <summary>
        /// YES, ON, TRUE and 1 read as true, any other text as false.
        /// </summary>
        public bool BoolValue
        {
            get
            {
                string v = Value.Trim().ToUpper();
                return v == "YES" || v == "ON" || v == "TRUE" || v == "1";
            }
            set { Value = value ? "Yes" : "No"; }
        }

        /// <summary>
        /// A number, or for an "Auto..." needle position the position it stands for; any other
        /// text reads as 0.
        /// </summary>
        private static float ToSingle(string text)
        {
            float result;
            if (float.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out result))
                return result;
            if (text != null && text.Trim().ToUpper().StartsWith("AUTO"))
                return SysSettings.ReturnAutoPosValue(text);
            return 0f;
        }

        private static int ToInteger(string text)
        {
            int result;
            if (int.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out result))
                return result;
            return (int)Math.Round(ToSingle(text));
        }

        #endregion

        public wfTaskVariable ShallowCopy()
        {
            wfTaskVariable copy = (wfTaskVariable)MemberwiseClone();
            copy.m_data = new List<string>(m_data);
            return copy;
        }

        public override string ToString()
        {
            return string.Format("{0}={1}", Name, Value);
        }
    }
}
