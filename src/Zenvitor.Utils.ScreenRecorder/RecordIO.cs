/*
 * Keeps the list of recorded files in an XML file under the user's roaming application-data
 * folder, and renames recorded files or deletes them to the recycle bin. ReadFileListFormXml
 * appends the stored items to a caller's list, drops entries that have no path or name or whose
 * file is gone, and sets needUpdate when it drops any. SaveFileListToXml rewrites the whole XML
 * file from the in-memory list. Both methods get the path from GetRecordListFile. ReadChildNodes
 * fills the path and URLs from child elements, and duration and size come from the item's
 * attributes.
 */
using Zenvitor.Utils.Record;
using Zenvitor.Utils.WinAPI;
using log4net;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using System.Web;

namespace Zenvitor.Utils.ScreenRecorder
{
    public static class RecordIO
    {
        /// <summary>
        /// Shared by every method here: rename failures and skipped list entries are logged rather
        /// than thrown.
        /// </summary>
        private static ILog log = LogManager.GetLogger(typeof(RecordIO));

        /// <summary>
        /// Hands filePath to the shell as a delete operation and returns its result code unchanged,
        /// which SHFileOperation makes zero on success.
        /// </summary>
        public static int RemoveFileToRecylebin(string filePath)
        {
            SHFILEOPSTRUCT lpFileOp = new SHFILEOPSTRUCT();

            lpFileOp.wFunc = FILEOP_FUNK.FO_DELETE;

            lpFileOp.pFrom = filePath;

            lpFileOp.pTo = null; //一定要是null

            // FOF_ALLOWUNDO sends the file to the recycle bin instead of deleting it for good, and
            // FOF_NOCONFIRMATION suppresses the shell's prompt.
            lpFileOp.fFlags = FILEOP_FLAGS.FOF_ALLOWUNDO | FILEOP_FLAGS.FOF_NOCONFIRMATION;

            //执行删除过程

            return Shell32.SHFileOperation(ref lpFileOp);
        }

        /// <summary>
        /// Renames within the file's own directory. It returns false for a null file or an empty
        /// name, an existing target or a failed move, and true for success or an unchanged name;
        /// targetFileExist is only ever set to true, never reset.
        /// </summary>
        public static bool RenameFile(RecordAVFile file, string newFileName, ref bool targetFileExist)
        {
            if (file == null || string.IsNullOrEmpty(newFileName))
            {
                return false;
            }

            // A name equal to the current one counts as success and nothing on disk is touched.
            if (file.FileName == newFileName)
            {
                return true;
            }

            string newFilePath = Path.Combine(file.Directory, newFileName);
            // An existing file at the target path is never overwritten; the caller learns of it
            // through targetFileExist.
            if (File.Exists(newFilePath))
            {
                targetFileExist = true;
                log.ErrorFormat("Failed to rename {0} to {1}, file exists.", file.FullPath, newFileName);
                return false;
            }

            try
            {
                FileInfo fi = new FileInfo(file.FullPath);
                fi.MoveTo(newFilePath);
            }
            catch (Exception ex)
            {
                log.ErrorFormat("Failed to rename {0} to {1}, {2}.", file.FullPath, newFileName, ex.Message);
                return false;
            }

            // The in-memory record takes the new name only after the move on disk has succeeded,
            // so a failed move leaves the record unchanged.
            file.Rename(newFileName);

            return true;
        }

        /// <summary>
        /// Resolves to ApplicationData\CompanyName\ProductName\RecordList.xml, with both folder
        /// names taken from the application's assembly attributes; this method does not create the
        /// folder.
        /// </summary>
        private static string GetRecordListFile()
        {
            return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Application.CompanyName, Application.ProductName, "RecordList.xml");
        }

        /// <summary>
        /// Items are appended and the list is never cleared, so a list passed in non-empty keeps
        /// its entries; a null list is replaced by a new one. A missing XML file leaves the list
        /// empty and needUpdate false.
        /// </summary>
        public static void ReadFileListFormXml(ref List<RecordAVFile> files, out bool needUpdate)
        {
            needUpdate = false;

            if (files == null)
            {
                files = new List<RecordAVFile>();
            }

            string recordListFile = GetRecordListFile();

            if (!File.Exists(recordListFile))
            {
                return;
            }

            XmlDocument xmlDoc = new XmlDocument();
            // Without a resolver the document loads no external DTDs or entities it references.
            xmlDoc.XmlResolver = null;
            xmlDoc.Load(recordListFile);
            // Only item elements that sit directly under the root record element are read.
            XmlNodeList nodeList = xmlDoc.SelectNodes("/record/item");
            foreach (XmlNode node in nodeList)
            {
                RecordAVFile recordFile = new RecordAVFile();

                ReadChildNodes(node, ref recordFile);

                // An entry without both a path and a name is skipped; needUpdate tells the caller
                // to save the cleaned list.
                if(string.IsNullOrEmpty(recordFile.FullPath) || string.IsNullOrEmpty(recordFile.FileName))
                {
                    log.ErrorFormat("A file item has no path or name, ingoring it.");
                    needUpdate = true;
                    continue;
                }

                // Entries whose file has been deleted outside the program drop out here, and the
                // next save then removes them from the XML.
                if (!File.Exists(recordFile.FullPath))
                {
                    log.InfoFormat("File not exists, not show in the list: {0}.", recordFile.FullPath);
                    needUpdate = true;
                    continue;
                }

                // Duration and size stay as the stored strings. If either attribute is missing,
                // the item is still listed, and only a log line records the gap.
                if (node.Attributes["duration"] != null)
                {
                    recordFile.Duration = node.Attributes["duration"].Value.ToString();
                }
                else
                {
                    log.ErrorFormat("A file {0} has no duration.", recordFile.FullPath);
                }

                if (node.Attributes["size"] != null)
                {
                    recordFile.Size = node.Attributes["size"].Value.ToString();
                }
                else
                {
                    log.ErrorFormat("A file {0} has no size.", recordFile.FullPath);
                }

                // Only items that passed every check above reach this line and get CanOperate set.
                recordFile.CanOperate = true;

                files.Add(recordFile);
                
            }
        }

        /// <summary>
        /// Builds the XML by hand and overwrites the file completely. Null entries are skipped, and
        /// empty YouTube or FTP URLs get no element at all, so reading them back leaves those
        /// fields at their defaults.
        /// </summary>
        public static void SaveFileListToXml(List<RecordAVFile> files)
        {
            if (files == null)
            {
                return;
            }

            StringBuilder xmlBuilder = new StringBuilder();
            // The declared utf-8 matches the Encoding.UTF8 passed to WriteAllText, which also
            // writes a byte-order mark.
            xmlBuilder.Append("<?xml version=\"1.0\" encoding=\"utf-8\" standalone=\"yes\" ?>\r\n");
            xmlBuilder.Append("<record>\r\n");

            foreach (RecordAVFile file in files)
            {
                if (file != null)
                {
                    string str = string.Format("\t<item duration=\"{0}\" size=\"{1}\">\r\n", file.Duration, file.Size);
                    xmlBuilder.Append(str);

                    // The path and URLs are HTML-encoded so that characters such as & and < do not
                    // break the markup; ReadChildNodes applies HtmlDecode to the same three
                    // fields.
                    str = string.Format("\t\t<file>{0}</file>\r\n", HttpUtility.HtmlEncode(file.FullPath));
                    xmlBuilder.Append(str);

                    if (!string.IsNullOrEmpty(file.YoutubeUrl))
                    {
                        str = string.Format("\t\t<youtube>{0}</youtube>\r\n", HttpUtility.HtmlEncode(file.YoutubeUrl));
                        xmlBuilder.Append(str);
                    }

                    if (!string.IsNullOrEmpty(file.FtpUrl))
                    {
                        str = string.Format("\t\t<ftp>{0}</ftp>\r\n", HttpUtility.HtmlEncode(file.FtpUrl));
                        xmlBuilder.Append(str);
                    }

                    xmlBuilder.Append("\t</item>\r\n");
                }
            }

            xmlBuilder.Append("</record>");

            File.WriteAllText(GetRecordListFile(), xmlBuilder.ToString(), Encoding.UTF8);

        }

        /// <summary>
        /// Walks only the direct children and ignores unknown element names; if a name repeats, the
        /// last one wins, so two file elements leave FullPath set from the second.
        /// </summary>
        private static void ReadChildNodes(XmlNode node, ref RecordAVFile file)
        {
            if (node == null)
            {
                return;
            }

            for (XmlNode childNode = node.FirstChild; childNode != null; childNode = childNode.NextSibling)
            {
                if (childNode.Name == "file")
                {
                    file.FullPath = HttpUtility.HtmlDecode(childNode.InnerText);
                }
                else if (childNode.Name == "youtube")
                {
                    file.YoutubeUrl = HttpUtility.HtmlDecode(childNode.InnerText);
                }
                else if (childNode.Name == "ftp")
                {
                    file.FtpUrl = HttpUtility.HtmlDecode(childNode.InnerText);
                }
            }
        }
    }
}
