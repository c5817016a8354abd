using System;
using System.Collections.Generic;
using daltaRa.Common;

namespace daltaRa.Tasks.Common
{
    /// <summary>
    /// The settings of one task, in the order the task adds them, found by name. Values read from
    /// a saved workflow wait in the variables bank until the task has added the setting they
    /// belong to.
    /// </summary>
    public class wfTaskVariables : List<wfTaskVariable>
    {
        private Dictionary<string, string> m_variablesBank = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public wfTaskVariables()
        {
        }

        /// <summary>
        /// A list holding the settings the task has now.
        /// </summary>
        public wfTaskVariables(wfTaskBase task)
        {
            AddRange(task.Variables);
        }

        /// <summary>
        /// Null when the task has no such setting, as the run and the volume validation test it.
        /// </summary>
        public wfTaskVariable this[string name]
        {
            get { return GetSingle(name); }
        }

        public wfTaskVariable this[EnumVarName name]
        {
            get { return this[name.ToString()]; }
        }

        /// <summary>
        /// Names compare without case: the tasks and the tool classes write some names in more
        /// than one case (VOLUME, Volume).
        /// </summary>
        public int IndexOf(string name)
        {
            return FindIndex(v => string.Equals(v.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        public bool Contains(string name)
        {
            return IndexOf(name) > -1;
        }

        public bool Contains(EnumVarName name)
        {
            return Contains(name.ToString());
        }

        /// <summary>
        /// Returns null when the task has no such setting.
        /// </summary>
        public wfTaskVariable GetSingle(string name)
        {
            int index = IndexOf(name);
            return index < 0 ? null : this[index];
        }

        /// <summary>
        /// A setting that the task adds again replaces the earlier one in its place and keeps its
        /// value.
        /// </summary>
        public new void Add(wfTaskVariable variable)
        {
            int index = IndexOf(variable.Name);
            if (index < 0)
            {
                variable.VarIndex = Count;
                base.Add(variable);
            }
            else
            {
                variable.VarIndex = index;
                variable.Value = this[index].Value;
                variable.UndoValue = this[index].UndoValue;
                this[index] = variable;
            }
            // The heading of a group is the first setting added with that group number.
            variable.HeaderIndex = FindIndex(v => v.FunctionGroup == variable.FunctionGroup);
        }

        public bool Remove(string name)
        {
            int index = IndexOf(name);
            if (index < 0)
                return false;
            RemoveAt(index);
            for (int i = index; i < Count; i++)
                this[i].VarIndex = i;
            return true;
        }

        #region Variables bank

        /// <summary>
        /// Keeps a saved value until the setting it belongs to is added.
        /// </summary>
        public void AddToVariablesBank(string name, string value)
        {
            m_variablesBank[name] = value;
        }

        /// <summary>
        /// The saved value of the named setting, or an empty text when none was saved.
        /// </summary>
        public string LoadFromVariablesBank(string name)
        {
            string value;
            return m_variablesBank.TryGetValue(name, out value) ? value : string.Empty;
        }

        public void RemoveFromVariablesBank(string name)
        {
            m_variablesBank.Remove(name);
        }

        public void ClearVariablesBank()
        {
            m_variablesBank.Clear();
        }

        /// <summary>
        /// Gives every setting of the task that has a saved value that value again, for example
        /// after AdjustVariables has reset it.
        /// </summary>
        public void ReLoadFromVariablesBank(wfTaskBase task)
        {
            foreach (wfTaskVariable variable in task.Variables)
            {
                string value;
                if (task.Variables.m_variablesBank.TryGetValue(variable.Name, out value))
                    variable.Value = value;
            }
        }

        #endregion

        /// <summary>
        /// A copy whose settings can be changed without changing these.
        /// </summary>
        public wfTaskVariables Clone()
        {
            wfTaskVariables copy = new wfTaskVariables();
            foreach (wfTaskVariable variable in this)
                copy.Add(variable.ShallowCopy());
            copy.m_variablesBank = new Dictionary<string, string>(m_variablesBank, StringComparer.OrdinalIgnoreCase);
            return copy;
        }
    }
}
