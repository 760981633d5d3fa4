/*
 * Reads and writes string settings for one named section of an XML file, client.config, kept in a
 * per-user application data folder. The constructor loads every add element of that section into
 * _settingTable. The typed getters parse those strings and fall back to a caller default, and the
 * setters change only the table until SaveSetting writes it back. When the per-user file is
 * absent, a client.config beside the assembly is read instead, and if neither exists an empty file
 * is created. SaveSetting always writes the per-user file, updating matching keys and appending
 * the rest.
 */
using System;
using System.Collections;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;

namespace SynoLin
{
    /// <summary>
    /// Zennolio Excel Client Helper Controller
    /// </summary>
    public class ZENNOLIOClientUtil
    {
        private const string CONFIG_NAME = "client.config";
        /// <summary>
        /// Maps each key to its string value for the one section; set by LoadSetting in the
        /// constructor, so it is never null afterwards.
        /// </summary>
        private Hashtable _settingTable;
        private string _section = "";

        public ZENNOLIOClientUtil(string section)
        {
            this._section = section;
            LoadSetting();
        }

        /// <summary>
        /// Config를 읽어오는 기능(NULL 체크)
        /// </summary>
        /// <param name="key"></param>
        /// <param name="def"></param>
        /// <returns></returns>
        public string GetStrValue(string key, string def)
        {
            string returnstr = GetConfigValue(key);
            // An empty stored value counts as missing, so it also yields def.
            if (returnstr.Equals(""))
            {
                return def;
            }
            else
                return returnstr;
        }
        public int GetIntValue(string key, int def)
        {
            int returnInt = 0;
            // E.g. "12" gives 12, while "", "1.5" or a number beyond int range gives def.
            if (int.TryParse(GetConfigValue(key), out returnInt))
            {
                return returnInt;
            }
            return def;
        }
        public bool GetBoolValue(string key, bool def)
        {
            // Case-insensitive: "true", "TRUE" and "True" all give true; any other text gives def.
            string chcekstr = GetConfigValue(key).ToUpper();
            if (chcekstr == "TRUE" || chcekstr == "FALSE")
            {
                return (chcekstr == "TRUE");
            }
            return def;
        }
        public Color GetColorValue(string key, Color def)
        {
            Color setColor = def;
            string[] col = GetConfigValue(key).Split(',');
            int n;

            // Needs exactly three comma-separated integers from 0 to 255: "255,128,0" gives that
            // opaque color, and "255,128" or "300,0,0" gives def.
            if (col.Length == 3 &&
                (int.TryParse(col[0], out n) && 0 <= n && n <= 255) &&
                    (int.TryParse(col[1], out n) && 0 <= n && n <= 255) &&
                        (int.TryParse(col[2], out n) && 0 <= n && n <= 255))
            {
                setColor = Color.FromArgb(int.Parse(col[0]), int.Parse(col[1]), int.Parse(col[2]));
            }

            return setColor;
        }

        /// <summary>
        /// Config 쓰기 기능
        /// </summary>
        /// <param name="key"></param>
        /// <param name="val"></param>
        public void SetConfigValue(string key, string val)
        {
            // Changes only the table; nothing reaches the file until SaveSetting.
            if (_settingTable.ContainsKey(key))
            {
                _settingTable[key] = val;
            }
            else
            {
                _settingTable.Add(key, val);
            }
        }
        public void SetConfigBoolValue(string key, bool val)
        {
            // Written as "True" or "False", which GetBoolValue reads back in any case.
            if (val)
                SetConfigValue(key, "True");
            else
                SetConfigValue(key, "False");
        }
        public void SetConfigColorValue(string key, Color val)
        {
            // Stores "R,G,B" in decimal, the form GetColorValue parses; alpha is not kept.
            SetConfigValue(key, string.Format("{0:D},{1:D},{2:D}",
                val.R, val.G, val.B));
        }

        /// <summary>
        /// Config 값을 꺼내 온다.(NULL 체크 없는 버전.)
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        public string GetConfigValue(string key)
        {   // setting을 null로 할당하지 않음에 유의!
            if (_settingTable.ContainsKey(key))
            {
                // Values loaded from the file are strings, and ToString returns whatever
                // SetConfigValue stored.
                return _settingTable[key].ToString();
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// 컨피그 파일 경로 가져오기
        /// </summary>
        /// <returns></returns>
        private string GetOldConfigFilePath()
        {
            // The folder of the assembly file itself, taken from its CodeBase URI; used only as a
            // fallback when loading.
            Uri uri = new Uri(Assembly.GetExecutingAssembly().CodeBase);
            return Path.Combine(Path.GetDirectoryName(uri.LocalPath), CONFIG_NAME);
        }
        private string GetConfigFilePath()
        {
            return Path.Combine(GetFileSystemPath(Environment.SpecialFolder.ApplicationData), CONFIG_NAME);
        }

        private string GetFileSystemPath(Environment.SpecialFolder folder)
        {
            // Creating the folder here means each call that builds a config path also makes sure
            // the folder exists, so CreateConfigFile can write into it.
            string folderPath = string.Format("{0}\\{1}\\{2}", Environment.GetFolderPath(folder), "Talnevik Information", "SYNOLIN");
            if (!System.IO.Directory.Exists(folderPath))
            {
                System.IO.Directory.CreateDirectory(folderPath);
            }
            return folderPath;
        }

        public string GetAppDataFolderPath()
        {
            // Uses the machine-wide application data folder, not the per-user one, under the same
            // two subfolders; created if missing.
            string folderPath = Path.Combine(GetFileSystemPath(Environment.SpecialFolder.CommonApplicationData), "TempFolder");
            if (!Directory.Exists(folderPath))
            {
                Directory.CreateDirectory(folderPath);
            }
            return folderPath;
        }

        private void LoadSetting()
        {
            // Loads once: a non-empty table is kept as it is.
            if (_settingTable == null || _settingTable.Count == 0)
            {
                _settingTable = new Hashtable();
                string appConfigPath = GetConfigFilePath();
                // The file beside the assembly is read only when the per-user file is absent, and
                // changes are still saved to the per-user path.
                if (!System.IO.File.Exists(appConfigPath))
                {
                    string oldConfigPath = GetOldConfigFilePath();
                    if (System.IO.File.Exists(oldConfigPath))
                    {
                        appConfigPath = oldConfigPath;
                    }
                }

                // When neither file exists, an empty file holding just the section element is
                // written at the per-user path.
                if (!System.IO.File.Exists(appConfigPath))
                {
                    CreateConfigFile(appConfigPath);
                }

                if (System.IO.File.Exists(appConfigPath))
                {
                    XmlDocument xml = new XmlDocument();
                    xml.Load(appConfigPath);
                    // When this section is missing under Configuration, no keys are loaded.
                    // A key listed twice makes Add throw.
                    if (xml["Configuration"][_section] != null)
                    foreach (XmlNode node in xml["Configuration"][_section])
                    {
                        if (node.Name == "add")
                        {
                            // Each add element needs key and value attributes; if one is missing,
                            // GetNamedItem returns null and reading Value throws.
                            _settingTable.Add(node.Attributes.GetNamedItem("key").Value, node.Attributes.GetNamedItem("value").Value);
                        }
                    }
                }
            }
        }

        private void CreateConfigFile(string appConfigPath)
        {
            XmlTextWriter xmlWriter = null;
            try
            {
                // File.CreateText overwrites any file at that path; the document holds the root
                // Configuration and one empty element named after the section.
                xmlWriter = new XmlTextWriter(System.IO.File.CreateText(appConfigPath));
                xmlWriter.WriteStartDocument();
                xmlWriter.WriteStartElement("Configuration");
                xmlWriter.WriteStartElement(_section);
                xmlWriter.WriteEndElement();
                xmlWriter.WriteEndElement();
                xmlWriter.WriteEndDocument();
            }
            finally
            {
                if (xmlWriter != null)
                {
                    // Closing the writer also closes the StreamWriter from CreateText, even if
                    // writing failed.
                    xmlWriter.Close();
                }
            }
        }

        public void SaveSetting()
        {
            IDictionaryEnumerator ide = _settingTable.GetEnumerator();
            // Config의 내용에 값이 새로 추가 되었을경우 따로 저장한다.
            // 이러한 case는 Setting 값이 추가 되었을 경우이다.
            Hashtable newEntries = new Hashtable();
            bool found;
            XmlDocument xml;
            XmlElement ele;
            // Saving always targets the per-user file, even when settings were loaded from the
            // file beside the assembly.
            string appConfigPath = GetConfigFilePath();
            if (!System.IO.File.Exists(appConfigPath))
            {
                CreateConfigFile(appConfigPath);
            }

            if (System.IO.File.Exists(appConfigPath))
            {
                //플러스 테이블 만들기
                xml = new XmlDocument();
                xml.Load(appConfigPath);
                // A file made for another section gets this section added.
                if (xml["Configuration"][_section] == null)
                {
                    xml["Configuration"].AppendChild(xml.CreateElement(_section));
                }
                while (ide.MoveNext())
                {
                    found = false;
                    // Each table key is matched against the section's add elements by exact key
                    // text, and the first match gets the new value.
                    foreach (XmlNode node in xml["Configuration"][_section])
                    {
                        if (node.Name == "add")
                        {
                            if (node.Attributes.GetNamedItem("key").Value.ToString().Equals(ide.Key.ToString()))
                            {
                                node.Attributes.GetNamedItem("value").Value = ide.Value.ToString();
                                found = true;
                                break;
                            }
                        }
                    }
                    // Keys not found in the file are gathered and appended after the matching
                    // pass, as new add elements at the end of the section.
                    if (!found)
                    {
                        newEntries.Add(ide.Key.ToString(), ide.Value.ToString());
                    }
                }

                //플러스 테이블 적용하기
                ide = newEntries.GetEnumerator();
                while (ide.MoveNext())
                {
                    ele = xml.CreateElement("add");
                    ele.SetAttribute("key", ide.Key.ToString());
                    ele.SetAttribute("value", ide.Value.ToString());
                    xml["Configuration"][_section].AppendChild(ele);
                }
                // Elements whose keys are not in the table are left in the file untouched.
                xml.Save(appConfigPath);
            }
        }
    }
}
