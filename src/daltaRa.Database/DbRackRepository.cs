/*
 * Repository of DbRack rows that passes the name Racks to the base repository and looks racks up
 * by RackID, class and position. Both Contains overloads first try a Count query and, if it
 * throws, scan every row from GetAll instead.
 */
using System;
using System.Data.Linq;
using daltaRa.Common;
using TelroLix.Core;

namespace daltaRa.Database
{
  public class DbRackRepository : RepositoryBase<DbRack>
  {
    public DbRackRepository(DataContext dataContext)
      : base(dataContext, "Racks")
    {
    }

    public override bool Contains(string rackID)
    {
      // Count does not work on rack and mat probably b/c "RackID" is not a primary key?
      try
      {
        return Count(c => c.RackID == rackID) != 0;
      }
      catch
      {
        // Any exception from Count lands here. The linear scan gives the same answer but loads
        // every rack.
        foreach (DbRack dbRack in GetAll())
        {
          if (dbRack.RackID == rackID)
          {
            return true;
          }
        }
        return false;
      }
    }

    public override bool Contains(DbRack item)
    {
      try
      {
        return Count(c => c.RackID == item.RackID) != 0;
      }
      catch
      {
        foreach (DbRack dbRack in GetAll())
        {
          if (dbRack.RackID == item.RackID)
          {
            return true;
          }
        }
        return false;
      }
    }

    public override DbRack GetSingle(string rackID)
    {
      return GetSingle(c => c.RackID == rackID);
    }

    public string CreateUniqueKey(int rackPosition)
    {
      // Position 3 yields Rack3, and nothing checks this against stored racks.
      return String.Format("Rack{0}", rackPosition);
    }

    public bool IsInstalled(string rackClassID, int position)
    {
      return Count(c => c.ClassID == rackClassID && c.Position == position) != 0;
    }

    public DbRack SelectByPosition(int position, bool throwException)
    {
      // The Position > -1 test means a negative position never matches.
      return GetSingle(c => c.Position == position && c.Position > -1);
    }
  }
}
