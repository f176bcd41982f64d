/*
 * Thin helpers over System.IO for text, binary and temporary files and for folders. CreateTextFile
 * goes through YUtils.CallWithRetry, while the other writers call the framework directly. Paths
 * are passed through as given, except that MoveFile builds its target with a backslash separator.
 */
using System;
using System.Threading.Tasks;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Collections.Generic;


namespace CalmeFen.Libs
{
    public class FileUtils
    {

        

        public static void CreateTextFile(string fileName, string content, Encoding? encoding = null)
        {
            // Runs the write inside YUtils.CallWithRetry with the arguments shown. The actual
            // write is in _CreateTextFile.
            YUtils.CallWithRetry(() => 
            {
                _CreateTextFile(fileName, content, encoding);
            },3, 500);
        }
        /// <summary>
        /// With no encoding, File.WriteAllText writes UTF-8 without a byte-order mark, and an
        /// existing file is overwritten.
        /// </summary>
        static void _CreateTextFile(string fileName, string content, Encoding? encoding)
        {
            if (encoding == null)
            {
                File.WriteAllText(fileName, content);
            }
            else
            {
                File.WriteAllText(fileName, content, encoding);
            }

            
        }

        public static async Task CreateTextFileAsync(string fileName, string content, Encoding? encoding = null)
        {
            // Passing false overwrites rather than appends. The default UTF8Encoding(false) also
            // omits the byte-order mark, matching the synchronous writer.
            using (StreamWriter sw = new StreamWriter(fileName, false, encoding ?? new UTF8Encoding(false)))
            {
                await sw.WriteAsync(content);
            }
        }

        public static void DeleteFile(string fileName)
        {
            File.Delete(fileName);
        }

        public static string ReadTextFile(string fileName, Encoding? encoding = null)
        {
            if(encoding == null)
            {
                // FileShare.ReadWrite lets this read a file that another process still holds open
                // for writing. The explicit-encoding branch uses File.ReadAllText and does not
                // request that sharing.
                using(FileStream stream = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                using(StreamReader sr = new StreamReader(stream)) { 
                    return sr.ReadToEnd();
                }
            }
            else
            {
                return File.ReadAllText(fileName, encoding);
            }
                    
        }

        public static string[] ReadTextFileLines(string fileName, Encoding? encoding = null)
        {
            if (encoding == null)
            {
                return File.ReadAllLines(fileName);
            }
            else
            {
                return File.ReadAllLines(fileName, encoding);
            }

        }

        /// <summary>
        /// Only slashes and colons are encoded, so "a/b:c" becomes "a%2Fb%3Ac". UnescapeFileName
        /// reverses this, and it also decodes any literal "%2F" or "%3A" that was already in the
        /// name.
        /// </summary>
        public static string EscapeFileName(string name)
        {
            return name.Replace("/", "%2F").Replace(":", "%3A");
        }
        public static string UnescapeFileName(string name)
        {
            return name.Replace("%2F", "/").Replace("%3A", ":");
        }

		public static void CopyFilesRecursively(string source, string target)
		{
			CopyFilesRecursively(new DirectoryInfo(source), new DirectoryInfo(target));
		}
		
		/// <summary>
		/// Copies with overwrite and only then deletes the source, so a failed copy leaves the
		/// source in place. An existing file of the same name in targetFolder is replaced.
		/// </summary>
		public static void MoveFile(string sourceFile, string targetFolder)
		{
			var file = new FileInfo(sourceFile);
			var target = targetFolder + @"\" + file.Name;
			File.Copy(sourceFile, target, true);
			File.Delete(sourceFile);
		}

		/// <summary>
		/// Recurses into each subdirectory first, creating the matching target subdirectory, then
		/// copies this level's files, overwriting any that already exist.
		/// </summary>
		public static void CopyFilesRecursively(DirectoryInfo source, DirectoryInfo target)
		{
			foreach (DirectoryInfo dir in source.GetDirectories())
				CopyFilesRecursively(dir, target.CreateSubdirectory(dir.Name));
			foreach (FileInfo file in source.GetFiles())
				file.CopyTo(Path.Combine(target.FullName, file.Name), true);
		}

        public static byte[] ReadBinaryFile(string fileName)
        {
            return File.ReadAllBytes(fileName);
        }

        public static string CreateTempFile(byte[] p, string extension = "tmp")
        {
            // The extension is appended to the name the system generated, giving a path such as
            // "…tmp.pdf", and that new path is the one written and returned.
            string fileName = Path.GetTempFileName() + "." + extension;
            File.WriteAllBytes(fileName, p);
            return fileName;
        }

        public static string CreateTempFile(string p, string extension = "tmp")
        {
            string fileName = Path.GetTempFileName() + "." + extension;
            File.WriteAllText(fileName, p);
            return fileName;
        }

        /// <summary>
        /// When deleting, up to three attempts are made, the last one after a one-second pause, and
        /// a third failure propagates. CreateDirectory then succeeds whether or not the folder
        /// still exists.
        /// </summary>
        public static void CreateFolderIfNotExists(string folder, bool deleteContentIfExists = false)
        {
            if (Directory.Exists(folder))
            {

                Log.wl("Deleting folder " + folder, 0);
                if (deleteContentIfExists)
                {
                    try
                    {
                        Directory.Delete(folder, true);
                    }
                    catch(Exception e)
                    {
                        try
                        {
                            Log.wl("Error deleting. Retrying...", 1);
                            Directory.Delete(folder, true);
                        }
                        catch (Exception e2)
                        {
                            Log.wl("Error deleting. Retrying...", 1);
                            System.Threading.Thread.Sleep(1000);
                            Directory.Delete(folder, true);
                        }
                    }
                }
            }
            Directory.CreateDirectory(folder);
        }
		
		 public static void CreateBinaryFile(string fileName, byte[] contenido)
        {
            File.WriteAllBytes(fileName, contenido);
        }
        
        public static string GetLastFolderName(string folder)
        {
            // The trailing separator is trimmed first, so "C:\data\out\" yields "out" rather than
            // an empty string.
            return Path.GetFileName(Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar));
        }

        public static IEnumerable<string> GetSubfolders(string folder)
        {
            // Returns bare folder names, not full paths.
            return Directory.GetDirectories(folder).Select(d => FileUtils.GetLastFolderName(d));
        }

        public static string[] GetFiles(string folder, string pattern)
        {
            return Directory.GetFiles(folder, pattern);
        }

        public static void CreateTempFolderIfNotExists()
        {
            // Only makes sure the system temp folder exists, and never deletes its content.
            FileUtils.CreateFolderIfNotExists(Path.GetTempPath());
        }
    }
}
