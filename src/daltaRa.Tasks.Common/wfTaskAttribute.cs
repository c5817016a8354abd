/*
 * Defines a data-free marker attribute for classes that subclasses also inherit.
 */
using System;
using daltaRa.Common;
using daltaRa.Sampler;
using daltaRa.Commands;
using daltaRa.Database;

namespace daltaRa.Tasks.Common
{
    #region wfTaskAttribute class

    [AttributeUsage(AttributeTargets.Class, Inherited = true)]
    public class wfTaskAttribute : System.Attribute
    {
        public wfTaskAttribute() { }
    }
    #endregion
}
