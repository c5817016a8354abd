/*
 * Moves workflow XML as binary blobs between files and the WorkflowRun table of SQL Server Compact
 * databases. WriteDbXML reads a whole file from the workflows folder into memory and inserts it as
 * a new row in daltaRa.sdf. DbXMLToFile reads one run's WorkflowXML blob from the reports database
 * WFRunDataBase.sdf in a single GetBytes call, writes it to the given path and reports success as
 * a bool. DbXMLToFile2 reads the same column from daltaRa.sdf in 100-byte chunks and reports
 * failures only through logging. Each method that touches the database builds and closes its own
 * connection.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Data;
using System.Data.SqlServerCe;

namespace daltaRa.Database
{
    public class DbXML
    {
        /// <summary>
        /// Writes a workflow XML file from the daltaRa ProgramData folder into the WorkflowRun table
        /// </summary>
        /// <param name="XMLFilename">XML Filename</param>
        public static void WriteDbXML(string XMLFilename)
        {
            // The argument is a bare name; "Run1" maps to
            // C:\ProgramData\daltaRa\Workflows\Run1.Xml.
            string szFilename = Path.Combine(daltaRa.Common.daltaRaSpecialFolders.WorkflowsFolder, String.Format("{0}.Xml", XMLFilename));
            // The target is fixed to daltaRa.sdf in the database folder, so rows written here go
            // to a different database from the one DbXMLToFile reads.
            string szDatabasePath = Path.Combine(daltaRa.Common.daltaRaSpecialFolders.DatabaseFolder, "daltaRa.sdf");

            // Open the file for reading.
            FileStream fsread = new FileStream(szFilename, System.IO.FileMode.Open, System.IO.FileAccess.Read);
            BinaryReader br = new BinaryReader(fsread);

            // The whole file is read in one call, and the cast requires its length to fit in an
            // Int32.
            Byte[] bin = br.ReadBytes((Int32)fsread.Length);

            // Remember to close the filestream.
            fsread.Close();
            br.Close();

            SqlCeConnection connection = new SqlCeConnection("Data Source=" + szDatabasePath);
            SqlCeCommand cmd = new SqlCeCommand();
            cmd.Connection = connection;
            cmd.CommandType = System.Data.CommandType.Text;
            cmd.CommandText = "INSERT INTO WorkflowRun(WorkflowXML)VALUES (@WorkflowXML)";
            // The bytes are bound as an Image parameter sized to the array, so the file is stored
            // byte for byte. Only WorkflowXML is supplied by this insert, and any other
            // WorkflowRun columns are left to the table.
            cmd.Parameters.Add("@WorkflowXML", SqlDbType.Image, bin.Length).Value = bin;

            // Insert errors are passed on to the caller, so it can tell whether the row was written.
            try
            {
                cmd.Connection.Open();
                cmd.ExecuteNonQuery();
            }
            finally
            {
                // The finally block closes the connection whether or not the insert throws, while
                // the exception itself still reaches the caller.
                cmd.Connection.Close();
            }
        }

        public static void DbXMLForWorkflowRunID(string WorkflowID)
        {
 
        }

        /// <summary>
        /// Returns true once the blob has been written and false when the output file cannot be
        /// created, a blob cannot be read, or anything else throws. Any existing file at filepath
        /// is deleted first, so a failed export leaves no old copy behind.
        /// </summary>
        public static bool DbXMLToFile(string WorkflowID, string filepath)
        {


 
                

            try
            {

                // Reads from the reports database WFRunDataBase.sdf under ProgramData, not from
                // the daltaRa.sdf that WriteDbXML inserts into.
                string szDatabasePath = Path.Combine(daltaRa.Common.daltaRaSpecialFolders.ProgramDataFolder, "Reports", "WFRunDataBase.sdf");
                string szXmlFilenameWithPath = filepath;

                // delete file if exists
                if (File.Exists(szXmlFilenameWithPath))
                {
                    File.Delete(szXmlFilenameWithPath);
                }

                SqlCeConnection connection = new SqlCeConnection("Data Source=" + szDatabasePath + "; Password = '#'");
                SqlCeCommand myCommand = new SqlCeCommand();
                myCommand.CommandText = "SELECT [WorkflowXML] FROM WorkflowRun WHERE [WorkflowRunID]=@WorkflowRunID";
                // A null WorkflowID is sent as an empty string rather than as DBNull.
                myCommand.Parameters.AddWithValue("@WorkflowRunID", WorkflowID ?? string.Empty);
                myCommand.Connection = connection;

                myCommand.Connection.Open();
                // The result set is opened as scrollable, but the loop below still reads it
                // forward once.
                SqlCeDataReader reader = myCommand.ExecuteResultSet(ResultSetOptions.Scrollable);

                FileStream fs = null;
                BinaryWriter bw = null;


               

                try
                {
                    // Create a file to write to.
                    fs = new FileStream(szXmlFilenameWithPath, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Write);
                }
                catch (Exception e)
                {
                    if (fs != null)
                    {
                        fs.Close();
                        fs = null;
                    }
                    Console.WriteLine(e.Message);
                   return false;
                }

                // Create a breader and use it to write bytes to the file.
                bw = new BinaryWriter(fs);

                // Every matching row is appended to the same file, so two rows with the same run
                // ID would be written one after the other.
                while (reader.Read())
                {
                    try
                    {
                        // Calling GetBytes with a null buffer returns the blob length. That length
                        // sizes the array for the second call, which copies the whole value at
                        // once.
                        long numBytes = reader.GetBytes(0, 0, null, 0, 0);

                        byte[] MyByte = new byte[numBytes];
                        reader.GetBytes(0, 0, MyByte, 0, (int)numBytes);

                        bw.Write(MyByte, 0, (int)numBytes);


                    }
                    catch (Exception e)
                    {
                        daltaRa.Common.SysDebug.WriteDebugInfo("Could not read Workflow from database (" + e.Message + ")");
                        return false;
                    }
                }

                if (bw != null)
                {
                    bw.Flush();
                    bw.Close();
                }
                if (fs != null)
                {
                    fs.Close();
                }


                reader.Close();
                myCommand.Connection.Close();


                return true;

            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                return false;
            }

     
        }



        /// <summary>
        /// Unlike DbXMLToFile, this reads from daltaRa.sdf, returns nothing, and reports failures
        /// only to the debug log or the console. Each matching row recreates the file with
        /// FileMode.Create, so when several rows match, only the last row's XML remains.
        /// </summary>
        public static void DbXMLToFile2(string WorkflowRunID, string filepath)
        {
            try
            {
                string szDatabasePath = Path.Combine(daltaRa.Common.daltaRaSpecialFolders.DatabaseFolder, "daltaRa.sdf");

                string szXmlFilenameWithPath = filepath;

                SqlCeConnection connection = new SqlCeConnection("Data Source=" + szDatabasePath);
                SqlCeCommand myCommand = new SqlCeCommand();
                myCommand.CommandText = "SELECT [WorkflowName],[WorkflowXML] FROM WorkflowRun WHERE [WorkflowRunID] = @WorkflowRunID";
                myCommand.Parameters.AddWithValue("@WorkflowRunID", WorkflowRunID ?? string.Empty);
                myCommand.Connection = connection;

                myCommand.Connection.Open();
                // GetBytes below reads column index 1, which is the WorkflowXML column of this
                // SELECT.
                SqlCeDataReader reader = myCommand.ExecuteReader(CommandBehavior.SingleResult);

                long startIndex = 0;
                const int chunkSize = 100;

                byte[] buffer = new byte[chunkSize];

                FileStream fs = null;

                while (reader.Read())
                {

                    try
                    {
                        // Create a file to write to.
                        fs = new FileStream(szXmlFilenameWithPath, System.IO.FileMode.Create, System.IO.FileAccess.Write);
                    }
                    catch
                    {
                        if (fs != null)
                        {
                            fs.Close();
                            fs = null;
                        }
                    }
                    // Create a breader and use it to write bytes to the file.
                    BinaryWriter bw = new BinaryWriter(fs);

                    // Reset the starting byte for the new image.
                    startIndex = 0;

                    // Read the bytes into outbyte[] and retain the number of bytes returned.

                    try
                    {
                        long retval;
                        retval = reader.GetBytes(1, startIndex, buffer, 0,
                                                 chunkSize);

                        // Continue reading and writing while there are bytes beyond the size of the buffer.
                        while (retval == chunkSize)
                        {
                            bw.Write(buffer);
                            bw.Flush();

                            // Reposition the start index to the end of the last buffer and fill the buffer.
                            startIndex += chunkSize;
                            retval = reader.GetBytes(1, startIndex, buffer, 0, chunkSize);
                        }

                        // Write the remaining buffer.
                        bw.Write(buffer, 0, (int)retval);
                        bw.Flush();
                    }
                    catch (Exception e)
                    {

                        daltaRa.Common.SysDebug.WriteDebugInfo("Could not read Workflow from database (" + e.Message + ")");

                    }
                    finally
                    {
                        if (bw != null)
                        {
                            bw.Flush();
                            bw.Close();
                        }
                        if (fs != null)
                        {
                            fs.Close();
                        }



                    }

                }

                reader.Close();
                myCommand.Connection.Close();
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
            }
        }
    }
}
