/*
 * Reads translated strings from an XML file whose root is translate; each key is a child element
 * and each language a separate attribute on it. For example, key form.btnupdate.text with lang en
 * reads the en attribute of that element. The constructor loads the file once into memory, or
 * creates it and its folder with an empty root if the file is missing. LeggiValore then answers
 * only from that in-memory document.
 */
using System;
using System.IO;
using System.Xml;

namespace VelviRo
{
    public class TranslateManager
    {
        private bool m_CreaBackup;
        private bool m_Cripta;
        private string m_FileName;
        private System.Xml.XmlDocument xmldoc;
        private const string ConfigSectionName = "translate";
        private const string ValueAttributeName = "valore";


        public TranslateManager(string FileName, bool CreaBackup)
        {
         
            m_FileName = FileName;
            m_CreaBackup = CreaBackup;
             

            xmldoc = new XmlDocument();
            FileInfo fi = new FileInfo(FileName);
            if (!fi.Exists)
            {
                if (!fi.Directory.Exists) fi.Directory.Create();
                xmldoc.AppendChild(xmldoc.CreateXmlDeclaration("1.0", "utf-8", ""));
                xmldoc.AppendChild(xmldoc.CreateElement(ConfigSectionName));
                xmldoc.Save(m_FileName);
            }
            else
            {
                xmldoc.Load(m_FileName);
            }
       
        }

        public string LeggiValore(string Chiave, string lang)
        {
            string valore = string.Empty;
            // Lookups use the document loaded at construction, so edits made to the file
            // afterwards are not seen.
            XmlElement ConfigSection = TrovaNodo(ConfigSectionName, xmldoc);
            XmlElement nd = TrovaNodo(Chiave, ConfigSection);
            // A missing key, or a key without an attribute for lang, gives an empty string.
            if (nd != null) valore = nd.GetAttribute(lang);
            return valore;
        }

    
        private void CreaBackup()
        {
            try
            {
                string backfile = m_FileName + ".bak";
                System.IO.File.Delete(backfile);
                System.IO.File.Copy(m_FileName, backfile);
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// Returns the first direct child whose name matches exactly, case included, or null when
        /// none does.
        /// </summary>
        private XmlElement TrovaNodo(string NomeNodo, XmlNode nd)
        {
            XmlNode tnd = null;
            foreach (XmlNode x in nd.ChildNodes)
            {
                if (x.Name == NomeNodo)
                {
                    tnd = x;
                    break;
                }

            }
            return (XmlElement)tnd;
        }

      


    }

}
