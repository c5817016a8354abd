/*
 * A repository for DbHelp rows keyed by the HelpKey string, plus two helpers that turn a help file
 * or a stream into a byte array. GetSingle and Delete both check Contains before they fetch.
 * Contains first tries a counted query, and if that query throws it scans GetAll in memory.
 * GetDbHelp reads a whole file from the help folder, while ConvertFromStreamReader copies the raw
 * bytes under a StreamReader.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TelroLix.Core;
using System.Data.Linq;
using System.IO;
using daltaRa.Common;

namespace daltaRa.Database
{
    public class DbHelpRepository : RepositoryBase<DbHelp>, IRepository<DbHelp>
    {
        public DbHelpRepository(DataContext dataContext)
            : base(dataContext, "")
        {
        }

        public override bool Contains(string HelpID)
        {
            bool queryResult;
            try
            {
                // Any match count other than zero means the key exists.
                queryResult = (base.Count(c => c.HelpKey == HelpID)) != 0;
            }
            catch
            {
                // If the query throws, every row from GetAll is compared to the key in memory, and
                // the first match returns true.
                foreach (var temp in GetAll())
                {
                    if (temp.HelpKey == HelpID)
                    {
                        return true;
                    }
                }
                return false;
            }
            return queryResult;
        }

        public override bool Contains(DbHelp item)
        {
            return Contains(item.HelpKey);
        }

        public override DbHelp GetSingle(string HelpID)
        {
            return GetSingle(HelpID, false);
        }

        /// <summary>
        /// A missing key returns null, or throws a DbException naming the key when throwException
        /// is true.
        /// </summary>
        public override DbHelp GetSingle(string HelpID, bool throwException)
        {
            if (Contains(HelpID))
            {
                return base.GetSingle(c => c.HelpKey == HelpID);
            }
            if (throwException)
            {
                throw new DbException(string.Format("HelpID '{0}' not found", HelpID));
            }
            return null;
        }

        /// <summary>
        /// A key that does not exist does nothing, because GetSingle(HelpID) passes false and
        /// returns null.
        /// </summary>
        public void Delete(string HelpID)
        {
            var temp = GetSingle(HelpID);
            if (temp == null)
            {
                return;
            }
            base.Delete(temp);
        }

        public DbHelp Create(string HelpID, string Help_Data)
        {
            return Create(HelpID); 
        }

        /// <summary>
        /// An empty key returns null. Any other key gets a new DbHelp with only HelpKey set, and
        /// this method does not insert it.
        /// </summary>
        public DbHelp Create(string HelpID = "")
        {
            if (HelpID == "")
                return null;
            return new DbHelp()
            {
                HelpKey = HelpID,
            };
        }
        public byte[] GetDbHelp(string HelpName)
        {
            FileStream file = null;
            BinaryReader reader = null;
            // If HelpName is an absolute path, Path.Combine returns HelpName unchanged and the
            // help folder is ignored.
            string path = Path.Combine(daltaRaSpecialFolders.HelpFolder, HelpName);
            try
            {
                file = new FileStream(path, FileMode.Open, FileAccess.Read);
                reader = new BinaryReader(file);
                // Reads the whole file in one call, with the file length cast to int.
                byte[] recordingBytes = reader.ReadBytes((int)file.Length);
                return recordingBytes;
            }
            catch (Exception e)
            {
                // Any I/O failure is rethrown as a plain Exception that carries only the original
                // message text, not the inner exception.
                throw new Exception("Could not save Help File to database (" + e.Message + ")");
            }
            finally
            {
                if (file != null)
                    file.Close();
                if (reader != null)
                    reader.Close();
            }
        }

        public byte[] ConvertFromStreamReader(StreamReader sr)
        {
            try
            {
                byte[] data;
                using (MemoryStream ms = new MemoryStream())
                {
                    // Copies the raw bytes of the underlying stream and skips the StreamReader's
                    // text decoding.
                    sr.BaseStream.CopyTo(ms);
                    data = ms.ToArray();
                }
                return data;
            }
            catch (Exception e)
            {
                throw new Exception("Could not save Help File to database (" + e.Message + ")");
            }
        }
    }
}
