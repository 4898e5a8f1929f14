/*
 * Maps paths under the current request's directory to disk folders and files, and streams files
 * back to the browser as attachments. PrepareFile relies on PrepareDirectory to make sure the
 * target folder exists before it builds a file name with a timestamp added. Download and
 * FileAsOutputStream both work out the attachment name and extension by splitting the path on
 * dots. They get the MIME type from GetContentType, and every member works through
 * HttpContext.Current, so the class only runs inside a live ASP.NET request.
 */
using System;
using System.Linq;
using System.Web;
using System.IO;
using System.Text.RegularExpressions;

namespace Sylanix.Files
{
    /// <summary>
    /// Provides a Set of Methods to Manipulate
    /// files/directories on the Servers Hard drive
    /// </summary>
    public static class FileSystemController
    {

        #region Directory

        /// <summary>
        /// Creating a new Path on a FileDrive
        /// </summary>
        /// <param name="serverDirectory">Directory Path</param>
        /// <returns>(new) DirectoryInfo Object</returns>         
        public static DirectoryInfo PrepareDirectory(string serverDirectory)
        {

            // serverDirectory is joined to the mapped folder by plain concatenation, so any
            // separator between the two must already be in the caller's string.
            string FullPath = HttpContext.Current.Server.MapPath(".") + serverDirectory;

            bool DirectoryExists = Directory.Exists(FullPath);
            DirectoryInfo DiskDirectory = null;

            // directory has already been created
            if (DirectoryExists)
            {
                // simply get the directory
                DiskDirectory = new DirectoryInfo(FullPath);
            }
            else
            {
                // create the directory
                DiskDirectory = Directory.CreateDirectory(FullPath);
            }
            return DiskDirectory;
        }

        #endregion

        #region Files

        /// <summary>
        /// Prepare a FileObject which is not yet uploaded
        /// </summary>
        /// <returns>FileInfo Object</returns>        
        public static FileInfo PrepareFile(string filename, string extension, string path)
        {
            // Spaces become underscores before the timestamp is added, so they never appear in the
            // base name.
            filename = filename.Replace(" ", "_");
            DirectoryInfo DiskDirectory = PrepareDirectory(path);

            string FullPath;

            // The date and time strings follow the current culture, so their wording and
            // separators vary by server locale; only the colons from the time are replaced.
            filename = filename + "_" +
                DateTime.Now.ToLongDateString() +
                "_" +
                DateTime.Now.ToLongTimeString().Replace(":", "_");

            // The extension is passed without its dot, because one is inserted here.
            FullPath = DiskDirectory.FullName + filename + "." + extension;

            return (new FileInfo(FullPath));
        }

        /// <summary>
        /// Same as the overload above, but takes no extension, so the resulting name ends with the
        /// time string.
        /// </summary>
        public static FileInfo PrepareFile(string filename, string path)
        {
            filename = filename.Replace(" ", "_");
            DirectoryInfo DiskDirectory = PrepareDirectory(path);

            string FullPath;

            filename = filename + "_" +
                DateTime.Now.ToLongDateString() +
                "_" +
                DateTime.Now.ToLongTimeString().Replace(":", "_");

            FullPath = DiskDirectory.FullName + filename;

            return (new FileInfo(FullPath));
        }

        /// <summary>
        /// Download an existing Document from the Vault.
        /// The Content Type is Evaluated, moreover the file can be deleted
        /// after the Download has been finished.
        /// </summary>
        public static void Download(string file, bool deleteFile)
        {
            // The path must contain at least one dot, or the index below falls outside the array.
            string[] SplitResult = file.Split('.');

            // The name is the piece just before the last dot, cut after the last slash or
            // backslash. For example, "C:\docs\q1 report.pdf" gives "q1_report", while
            // "C:\docs\a.b.pdf" gives only "b".
            string DownLoadFileName = Regex.Split(SplitResult[SplitResult.Length - 2], @"[\\/]").Last().Replace(" ", "_").Replace(",", "_").Replace("'", "_").Replace("\"", "_");
            string FileExtension = SplitResult.Last();


            // Headers are cleared first so that only this attachment header and content type are
            // sent.
            HttpContext.Current.Response.ClearHeaders();
            HttpContext.Current.Response.AppendHeader
                ("content-disposition", "attachment; filename=\"" + DownLoadFileName + "." + FileExtension + "\"");
            HttpContext.Current.Response.ContentType = GetContentType(FileExtension);
            // Flush sends the headers and file to the client before any delete runs, so the file
            // is removed only after it has been written out.
            HttpContext.Current.Response.WriteFile(file);
            HttpContext.Current.Response.Flush();

            if (deleteFile)
            {
                FileSystemController.Delete(file);
            }
                    
            // Ends the response, so nothing more is sent for this request.
            HttpContext.Current.Response.End();
        }

        public static Stream FileAsOutputStream(string file)
        {
            HttpContext.Current.Response.Clear();
            // Buffering is switched on before the headers are set. The flush below then sends them
            // ahead of anything the caller writes to the returned stream.
            HttpContext.Current.Response.BufferOutput = true;

            string[] SplitResult = file.Split('.');

            // Unlike Download, this only replaces spaces, and the filename in the header is not
            // quoted.
            string DownLoadFileName = Regex.Split(SplitResult[SplitResult.Length - 2], @"[\\/]").Last().Replace(" ", "_");
            string FileExtension = SplitResult.Last();


            HttpContext.Current.Response.ContentType = GetContentType(FileExtension);
            HttpContext.Current.Response.AppendHeader
                ("Content-Disposition", "attachment; filename=" + DownLoadFileName.Replace(" ", "_") + "." + FileExtension);
            HttpContext.Current.Response.Flush();
            
            return HttpContext.Current.Response.OutputStream;

        }

        /// <summary>
        /// Evaluate the Documents extendion and return 
        /// the certain ContentType as string.
        /// </summary>
        private static string GetContentType(string extension)
        {
            string contentType = "";

            // The match is case-sensitive, so "PPTX" or "Docx" fall through to the default.
            switch (extension)
            {
                
                case "pptx":
					contentType = "application/vnd.openxmlformats-officedocument.presentationml.presentation";
	                break;
                case "ppt":
                case "pot":
                case "pps":
                case "ppa":
                    contentType = "application/vnd.ms-powerpoint";
                    break;
                case "doc":
                case "dot":
                    contentType = "application/msword";
                    break;
                case "docx":
                    contentType = "application/vnd.openxmlformats-officedocument.wordprocessingml.document";
                    break;
                case "xls":
                case "xlt":
                case "xla":
                    contentType = "application/vnd.ms-excel";
                    break;
                case "xlsx":
                    contentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet";
                    break;
                // Any extension not listed here, such as "pdf" or "zip", is served as text/plain.
                default:
                    contentType = "text/plain";
                    break;
            }

            return contentType;
        }

        /// <summary>
        /// Delete the File denoted by the 
        /// specific file string
        /// </summary>
        public static void Delete(string file)
        {
            // File.Delete does nothing if the file does not exist, so calling it twice is
            // harmless.
            File.Delete(file); 
        }

        #endregion 
    }
}
