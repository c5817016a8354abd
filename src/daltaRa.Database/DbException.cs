/*
 * Exception subclass that carries only a message string.
 */
using System;

namespace daltaRa.Database
{
  public class DbException : Exception
  {
    public DbException(string message)
      : base(message)
    {
    }
  }
}
