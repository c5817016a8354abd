/*
 * Downloads a JSON list of update files, fetches the ones that need fetching into a local folder
 * and checks each against its expected SHA-256 hash. R_Json drives the flow: it reads the
 * manifest, asks Comp_DIR whether a file should be fetched, calls Download_one_file, then hashes
 * the result with Tain3. Comp_DIR and the version checks compare file names through Parser_in,
 * which splits a name into four fixed-position fields. DirectoryCopy and Check_for_dir are
 * standalone file-system helpers. Every member is static, and each method that downloads makes its
 * own WebClient.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using System.IO;
using System.Net;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using System.Security.Cryptography;

using System.Net.NetworkInformation;
using System.Security.Cryptography.X509Certificates;

using System.Net.Security;



namespace daltaRa.Upgrade
{

    public class UpgradeSoftware : WebClient
    {



        public static Dictionary<string, string> NewFiles1 { set; get; } 
        public static Dictionary<string, string> NewFiles2 { set; get; }


        // Download and parse Json file 
        public static int R_Json(string Dir_upd)
        {
            WebClient n = new WebClient();
            string locDir     = @"c:/daltaRa/TEMP_New/" + Dir_upd;

            string src_dim    = "https://updates.example/s/";

            string json_name = Dir_upd;
            Stream st = n.OpenRead(src_dim + json_name);
            StreamReader sr = new StreamReader(st);

             // Only the first line of the response is read, so the whole JSON array must be on one
             // line.
             string r = sr.ReadLine();  

            var NewFiles_aum = new Dictionary<string, string>();        //filename + hash
            var NewFiles_bum = new Dictionary<string, string>();        // path + hash 
            var NewFiles_cum = new Dictionary<string, string>();        //filename + archived
             var NewFiles_tum = new List<string>();        // download urls

            // Each array element is expected to carry downloadUrl, archived and hash.
            JArray a = JArray.Parse(r);


            for (int i = 0; i < a.Count; i++)
            {
                NewFiles_tum.Add((string)a[i]["downloadUrl"]);
                              // Add throws ArgumentException when two URLs end in the same file
                              // name, because three of these dictionaries are keyed by file name
                              // or URL.
                              NewFiles_cum.Add(Path.GetFileName(NewFiles_tum[i]), (string)a[i]["archived"]);  // file name only  
                              NewFiles_bum.Add((string)a[i]["downloadUrl"], (string)a[i]["hash"]); 
                             NewFiles_aum.Add(Path.GetFileName(NewFiles_tum[i]), (string)a[i]["hash"]);  // file name only  
            }

            st.Close();

            int result = 1;

            foreach (var item in NewFiles_tum)
            {
              // The check is an exact, case-sensitive match on "True". A JSON boolean true also
              // gives "True" through the string cast.
              if (!string.Equals(NewFiles_cum[Path.GetFileName(item)], "True")  )
                        {
                           // The download happens only when the auxiliary list has a line that is
                           // not newer than this file name. This includes lines whose first two
                           // fields differ from the name's.
                           if (Comp_DIR(Path.GetFileName(item), @"c:/daltaRa/Upgrade1_New/AUX_FILE.txt")){
                                                       
                           Download_one_file(item, locDir);
                                     }

                           // The hash is taken even when the download was skipped, so a file
                           // already in locDir is verified too. A missing file makes Tain3 return
                           // null, which never equals the expected hash.
                           string  oo_result = Tain3(@locDir + '/' + Path.GetFileName(item) );

                              // The comparison ignores case because Tain3 returns uppercase hex
                              // while the manifest hash may be lowercase.
                              if (!string.Equals(NewFiles_aum[Path.GetFileName(item)], oo_result, StringComparison.OrdinalIgnoreCase))
                              {
                                     // A file that fails the check is removed, so only verified
                                     // files stay in locDir.
                                     File.Delete((locDir + '/' + Path.GetFileName(item)));
                                     result = 0;

                               }

                            Console.WriteLine("    {0}  is it right   ",  oo_result);
                         }
                        else { Console.WriteLine(" Probably achieved file is doiwnlodaed *************" ); }
            }

            return result;
        }  

        



         // Download one file
        public static void Download_one_file(string file_a, string LocDir)

        {
           
             WebClient mm = new WebClient();
            string  filename = Path.GetFileName(file_a);

            string dir1 = @LocDir;

             DirectoryInfo di = new DirectoryInfo(dir1);

                                        if (!(Directory.Exists(dir1)))
                                              {
                                                 Directory.CreateDirectory(dir1);
                                              }

             try { mm.DownloadFile(file_a, LocDir + '/' + filename); }
             catch { Console.WriteLine("There is an Exception"); }
        }


        /// <summary>
        /// Returns true when the path has the Directory attribute. File.GetAttributes throws if the
        /// path does not exist.
        /// </summary>
        public static bool Check_for_dir(string name)
        {

            if ((File.GetAttributes(name) & FileAttributes.Directory) == FileAttributes.Directory)
            {
                  return true;
            }

                  return false;
           

        }



        // Copy DIR 
        public static void DirectoryCopy(string sourceDirName, String destDirName, bool copySubDirs)
           {
          
          string curDir = Environment.CurrentDirectory;
     
    
            // Get the subdirectories for the specified directory.
            DirectoryInfo dir = new DirectoryInfo(sourceDirName);

            if (!dir.Exists)
            {
                throw new DirectoryNotFoundException(
                    "Source directory does not exist or could not be found: "
                    + sourceDirName);
            }

            // The subdirectory list is read before the destination is created, so a destination
            // inside the source does not appear in this top-level list.
            DirectoryInfo[] dirs = dir.GetDirectories();
            // If the destination directory doesn't exist, create it.
            if (!Directory.Exists(destDirName))
            {
                Directory.CreateDirectory(destDirName);
            }


            // Get the files in the directory and copy them to the new location.
            FileInfo[] files = dir.GetFiles();
            foreach (FileInfo file in files)
            {
                string temppath = Path.Combine(destDirName, file.Name);

                try {
                      file.CopyTo(temppath, false); // Change to True if you allow rewrite files 
                    }
                catch {
                      Console.WriteLine("   stm   ");
                     }

            }

            // If copying subdirectories, copy them and their contents to new location.
            if (copySubDirs)
            {
                foreach (DirectoryInfo subdir in dirs)
                {
                    string temppath = Path.Combine(destDirName, subdir.Name);
                    DirectoryCopy(subdir.FullName, temppath, copySubDirs);
                }
            }
        }




        /// <summary>
        /// Downloads from_JSON into c:/daltaRa/TEMP once for every non-empty line of the text file
        /// that is not newer than it. Several such lines cause repeated downloads.
        /// </summary>
        public static void Comp_DIR_old(string from_JSON, string old_files)
        {
            var Comp_DIR_PATH = @"c:/daltaRa/TEMP";

          StreamReader file = new StreamReader("c:/daltaRa4/TETS1.txt");
          string line;
          while ((line = file.ReadLine()) != null) 
           { 
            if (line.Length > 0) 
            {
                   if (!New_version_string(line, from_JSON))
                  {
                      Download_one_file(from_JSON, Comp_DIR_PATH);
                  }
            }
           }
        }

        /// <summary>
        /// Returns true at the first non-empty line that New_version_string does not rank as newer
        /// than from_JSON. It returns false when the file is empty or every line is newer.
        /// </summary>
        public static bool Comp_DIR(string from_JSON, string old_files)
        {
            StreamReader file = new StreamReader(@"C:/daltaRa/Upgrade1_new/AUX_FILE.txt");
            string line;
            while ((line = file.ReadLine()) != null)
            {
                if (line.Length > 0)
                {


                    if (!New_version_string(line, from_JSON))
                    {
                        return true;
                    }
                 
                }
            }

            return false;
        }




        //Check is it new?
        public static bool New_version(FileInfo f1, FileInfo f2)
        {
            string x = f1.Name;
            string y = f2.Name;

            string[] o1 = new string[4];
            string[] o2 = new string[4];
            o1 = Parser_in(x);
            o2 = Parser_in(y);

            if (o1[0].Equals(o2[0]))
            {
                if (o1[1].Equals(o2[1]))
                {
                    if (o1[2].Equals(o2[2]))
                    {
                        if (String.CompareOrdinal(o1[3], o2[3]) > 0)
                        { return true; }
                        else { return false; }
                    }
                    else
                    {
                        if (String.CompareOrdinal(o1[2], o2[2]) > 0)
                        { return true; }
                        else { return false; }
                    }
                }
                else { return false; }
            }
            else { return false; }



        }

        //Check is it new?
        public static bool New_version_string(string f1, string f2)
        {
            string[] newFields = Parser_in(f1);
            string[] oldFields = Parser_in(f2);

            if (newFields[0].Equals(oldFields[0]))
            {
                if (newFields[1].Equals(oldFields[1]))
                {
                    if (newFields[2].Equals(oldFields[2]))
                    {
                        // The comparison is ordinal text, so it follows numeric order only for
                        // equal-width, zero-padded digits.
                        if (String.CompareOrdinal(newFields[3], oldFields[3]) > 0)
                        { return true; }
                        else { return false; }
                    }
                    else
                    {
                        if (String.CompareOrdinal(newFields[2], oldFields[2]) > 0)
                        { return true; }
                        else { return false; }
                    }
                }
                else { return false; }
            }
            else { return false; }
        }


        // Parse string
        public static string[] Parser_in(string name)
        {
            StringBuilder st = new StringBuilder();
            int z = 0;
            string[] fields = new string[4];


            char[] chars = name.ToCharArray();

            foreach (var item in chars)
            {
                if (item >= '0' && item <= '9')
                {
                    z++;
                    st.Append(item);

                }


            }
            st.Clear();

            for (int i = 0; i < 2; i++)
            { st.Append(chars[i]); }

            string y1 = st.ToString();
            st.Clear();

            for (int i = 3; i < 8; i++)
            { st.Append(chars[i]); }

            string y2 = st.ToString();
            st.Clear();

            for (int i = 9; i < 11; i++)
            { st.Append(chars[i]); }

            string y3 = st.ToString();
            st.Clear();

            for (int i = 12; i < 14; i++)
            { st.Append(chars[i]); }

            string y4 = st.ToString();
            st.Clear();

            fields[0] = y1;
            fields[1] = y2;
            fields[2] = y3;
            fields[3] = y4;

            return fields;

        }

        /// <summary>
        /// Returns the file's SHA-256 as 64 uppercase hex characters with the hyphens from
        /// BitConverter removed. It returns null when the folder or file cannot be found or opened,
        /// since FileNotFoundException is an IOException.
        /// </summary>
        public static   String Tain3(string file_name)
        {
            Dictionary<string, string> NameSha256 = new Dictionary<string, string>();

            try
            {
                   FileInfo aLong = new FileInfo(@file_name);
                   SHA256 aum = SHA256.Create();

                   byte[] ChecSum;

                   FileStream rrr = aLong.Open(FileMode.Open);
                   rrr.Position = 0;

                   ChecSum = aum.ComputeHash(rrr);

                    NameSha256.Add(aLong.Name, BitConverter.ToString(ChecSum).Replace("-", string.Empty));

                    Console.WriteLine("  {0} :  {1} ", aLong.Name, BitConverter.ToString(ChecSum).Replace("-", string.Empty));

                    rrr.Close();

                    return BitConverter.ToString(ChecSum).Replace("-", string.Empty);

            }
            catch (DirectoryNotFoundException)
            {
                Console.WriteLine("Error: The directory specified could not be found.");
                return null;
            }
            catch (IOException)
            {
                Console.WriteLine("Error: A file in the directory could not be accessed.");
                return null;
            }
        }


    }
}
