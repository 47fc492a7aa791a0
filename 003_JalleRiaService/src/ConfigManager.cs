/*
 * Keeps a small XML settings file in memory, with each setting as a child element of the root
 * configuration element and its text in a valore attribute. The constructor loads the file once,
 * or first creates it with an empty root. LeggiValoreConfig and SalvaConfig find elements through
 * TrovaNodo, and each save rewrites the whole file, optionally after copying the old one to a
 * .bak.
 */
using System;
using System.Xml;
using System.IO;

namespace JalleRiaService
{
    public class ConfigManager
    {
        string m_FileName;
        XmlDocument xmldoc;
        private bool m_CreaBackup;
        const string ConfigSectionName = "configuration";
        const string ValueAttributeName = "valore";

        public ConfigManager(string FileName, bool CreaBackup)
        {
            m_FileName = FileName;
            m_CreaBackup = CreaBackup;
            xmldoc = new XmlDocument();

            FileInfo fi = new FileInfo(FileName);
            if (!fi.Exists)
            {
                if (!fi.Directory.Exists) { fi.Directory.Create(); }
                xmldoc.AppendChild(xmldoc.CreateXmlDeclaration("1.0", "utf-8", ""));
                xmldoc.AppendChild(xmldoc.CreateElement(ConfigSectionName));
                xmldoc.Save(m_FileName);
            }
            else
            {
                // The document is read only here, so later outside edits to the file are not seen
                // by this instance and are overwritten by its next save.
                xmldoc.Load(m_FileName);
            }
        }

        public string LeggiValoreConfig(string Chiave)
        {
            // A key with no element returns this empty string, which Globals.IfNull turns into the
            // property's default.
            string valore = string.Empty;

            XmlElement xmlSezioneConfig = TrovaNodo(ConfigSectionName, xmldoc);
            XmlElement xmlNodoConfigurazione = TrovaNodo(Chiave, xmlSezioneConfig);
            if (xmlNodoConfigurazione != null)
            {
                valore = xmlNodoConfigurazione.Attributes[ValueAttributeName].Value;
            }
            return valore;

        }

        public void SalvaConfig(string Chiave, string Valore)
        {
            XmlElement xmlSezioneConfig = TrovaNodo(ConfigSectionName, xmldoc);
            XmlElement xmlNodoConfigurazione = TrovaNodo(Chiave, xmlSezioneConfig);
            if (xmlNodoConfigurazione == null)
            {
                xmlNodoConfigurazione = xmldoc.CreateElement(Chiave);
                xmlNodoConfigurazione.SetAttribute(ValueAttributeName, Valore);
                xmlSezioneConfig.AppendChild(xmlNodoConfigurazione);
            }
            else
            {
                xmlNodoConfigurazione.Attributes[ValueAttributeName].Value = Valore;
            }

            // The backup is taken before saving, so the .bak holds the file as it was before this
            // change.
            if (m_CreaBackup) CreaBackup();
            xmldoc.Save(m_FileName);
        }

        private void CreaBackup()
        {
            try
            {
                string f = m_FileName + ".bak";
                // Deleting first is needed because File.Copy without overwrite fails if the target
                // exists; any error is ignored so the save still goes ahead.
                File.Delete(f);
                File.Copy(m_FileName, f);
            }
            catch (Exception)
            { }
        }

        private XmlElement TrovaNodo(string NomeNodo, XmlNode nd)
        {
            XmlNode chldNode = null;

            // Only direct children are searched and names are compared case-sensitively; the first
            // match wins and no match returns null.
            foreach (XmlNode x in nd.ChildNodes)
            {
                if (x.Name == NomeNodo)
                {
                    chldNode = x;
                    break;
                }
            }
            return (XmlElement)chldNode;
        }
    }
}
