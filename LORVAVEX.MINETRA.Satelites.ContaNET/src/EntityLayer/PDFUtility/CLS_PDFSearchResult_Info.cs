/*
 * Stores PDF search hits, each with its page, value, bounding box, order, validity flag, key, file
 * and field name. It keeps one list per account number in an XML file under a relative Config
 * folder. ResultsInfo.LoadConfig and SaveConfig build the file name from the account number and
 * create the folder when it is missing. LoadConfig returns an empty list when no file exists yet.
 * Both methods write the path into the shared static PathFileNameConfig, so that field holds
 * whatever the latest call used.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.PDFUtility
{
    public class CLS_PDFSearchResult_Info
    {
        public int Id { get; set; }        
        public int Page { get; set; }
        public string Value { get; set; }
        public double Top { get; set; }
        public double Left { get; set; }
        public double Width { get; set; }
        public double Height { get; set; }        
        public int Order { get; set; }
        public bool ItIsValid { get; set; }
        public string Key { get; set; } public string File { get; set; } public string FieldName { get; set; }

        /// <summary>
        /// Nine constants cover Id through ItIsValid; Key, File and FieldName have no entry here.
        /// </summary>
        public class FieldNames
        {
            public const string Id = "Id";
            public const string Page = "Page";
            public const string Value = "Value";
            public const string Top = "Top";
            public const string Left = "Left";
            public const string Width = "Width";
            public const string Height = "Height";
            public const string Order = "Order";
            public const string ItIsValid = "ItIsValid";
        }
    }
    public class ResultsInfo
    {
        /// <summary>
        /// A public field, so XmlSerializer writes and reads it as a 'Results' element; the
        /// constructor sets it to an empty list.
        /// </summary>
        public List<CLS_PDFSearchResult_Info> Results;
        public ResultsInfo()
        {
            Results = new List<CLS_PDFSearchResult_Info>();
        }        
        /// <summary>
        /// The '{0}' placeholder is never filled with string.Format; both methods overwrite this
        /// value with a concatenated path, e.g. account '1234' gives 'Config\ListSearch_1234.xml'.
        /// </summary>
        public static string PathFileNameConfig = "Config\\ListSearch_{0}.xml";
        /// <summary>
        /// The system temp folder with its trailing separator removed, so callers add their own
        /// separator.
        /// </summary>
        public static string PathFileNameTmp = System.IO.Path.GetTempPath().TrimEnd(System.IO.Path.DirectorySeparatorChar);

        public static ResultsInfo LoadConfig(string numcuenta)
        {
            try
            {
                // Because the field is static, each call replaces the previous account's path for
                // every reader.
                PathFileNameConfig = PathFileNameConfig = "Config\\ListSearch_" + numcuenta + ".xml";
                if (!System.IO.Directory.Exists("Config"))
                {
                    System.IO.Directory.CreateDirectory("Config");
                }
                if (System.IO.File.Exists(PathFileNameConfig))
                {
                    System.Xml.Serialization.XmlSerializer ser = new System.Xml.Serialization.XmlSerializer(typeof(ResultsInfo));
                    System.IO.StreamReader reader = new System.IO.StreamReader(PathFileNameConfig);
                    ResultsInfo rtn = (ResultsInfo)ser.Deserialize(reader);
                    reader.Close();
                    return rtn;
                }
                else
                {
                    // A missing file gives a new empty ResultsInfo, never null, unlike
                    // CLS_PDFUtility.LoadConfig.
                    return new ResultsInfo();
                }
            }
            catch (Exception ex)
            {
                throw new Exception("LoadConfig: " + ex.Message);
            }
        }
        public static void SaveConfig(ResultsInfo config, string numcuenta)
        {
            try
            {

                // The folder is created first because File.Create fails when the folder is absent.
                if (!System.IO.Directory.Exists("Config"))
                {
                    System.IO.Directory.CreateDirectory("Config");
                }
                PathFileNameConfig = PathFileNameConfig = "Config\\ListSearch_" + numcuenta + ".xml";
                var ser = new System.Xml.Serialization.XmlSerializer(typeof(ResultsInfo));
                // File.Create overwrites any earlier list saved for the same account.
                System.IO.FileStream file = System.IO.File.Create(PathFileNameConfig);
                ser.Serialize(file, config);
                file.Close();

            }
            catch (Exception ex)
            {
                throw new Exception("SaveConfig: " + ex.Message);
            }
        }
    }


}
