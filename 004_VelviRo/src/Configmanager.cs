/*
 * Keeps settings in an XML file whose root element is configuration; each setting is a child
 * element named after its key, with the value in a valore attribute. The constructor creates or
 * loads the file into an in-memory XmlDocument. Reads look values up in that document, and writes
 * change it and save it whole to disk. With encryption on, the file rests encrypted between calls:
 * every public operation ends with CriptaFile, and the constructor and reads call DeCriptaFile
 * first.
 */
using System;
using System.Xml.XPath;
using System.Xml;
using System.IO;


namespace VelviRo
{
    public class ConfigManager
    {

        private bool m_CreaBackup;
        private bool m_Cripta;
        private string m_FileName;
        private System.Xml.XmlDocument xmldoc;
        private const string ConfigSectionName = "configuration";
        private const string ValueAttributeName = "valore";

        Crypto cry = new Crypto("configmanager");


        /// <summary>
        /// The two-argument form leaves encryption off.
        /// </summary>
        public ConfigManager(string FileName, bool CreaBackup) : this(FileName, CreaBackup, false)
        {
        }

        public ConfigManager(string FileName, bool CreaBackup, bool CriptaConfig)
        {
            m_FileName = FileName;
            m_CreaBackup = CreaBackup;
            m_Cripta = CriptaConfig;

            // A missing file is created with its folder, an XML declaration and an empty
            // configuration root, so a new file already has the root the lookups need.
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
                // With encryption on, the file rests encrypted, so it is decrypted before Load.
                if(m_Cripta) DeCriptaFile(m_FileName);
                xmldoc.Load(m_FileName);
            }

            // This runs after both branches, so with encryption on the file ends encrypted either
            // way, while the parsed document stays plain in memory.
            if(m_Cripta) CriptaFile(m_FileName);

        }

        public string LeggiValoreConfig(string Chiave)
        {
            // A key that is not found returns this empty string.
            string valore = string.Empty;
            if(m_Cripta) DeCriptaFile(m_FileName);
            // The value comes from the document loaded in the constructor or changed since by
            // SalvaConfig, not from a fresh read of the file; decrypting and re-encrypting only
            // touch the file on disk.
            XmlElement ConfigSection = TrovaNodo(ConfigSectionName, xmldoc);
            XmlElement nd = TrovaNodo(Chiave, ConfigSection);
            if (nd != null) valore = nd.Attributes[ValueAttributeName].Value;

            if(m_Cripta) CriptaFile(m_FileName);
            return valore;
        }

        public void SalvaConfig(string Chiave, string Valore)
        {
            
            XmlElement ConfigSection = TrovaNodo(ConfigSectionName, xmldoc);
            XmlElement nd = TrovaNodo(Chiave, ConfigSection);
            if (nd == null) //se NON c'è la creo
            {
                nd = xmldoc.CreateElement(Chiave);
                nd.SetAttribute(ValueAttributeName, Valore);
                ConfigSection.AppendChild(nd);
            }
            else // se c'è la imposto
            {
                // An existing element only has its valore attribute overwritten, so saving the
                // same key twice never adds a second element.
                nd.Attributes[ValueAttributeName].Value = Valore;
            }
            // The backup runs before Save, so the .bak holds the file as it was before this
            // change, encrypted if encryption is on.
            if (m_CreaBackup) CreaBackup();
            xmldoc.Save(m_FileName);
            if(m_Cripta) CriptaFile(m_FileName);
        }

       

        /// <summary>
        /// Replaces any older .bak with a copy of the current file. Errors are swallowed, so a
        /// failed backup does not stop the save that follows.
        /// </summary>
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
        /// Returns the first direct child of nd whose name equals NomeNodo exactly, case included,
        /// or null when none matches; deeper levels are not searched.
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

        /// <summary>
        /// Reads the whole file as text, passes it through the Crypto instance, and overwrites the
        /// same file with the Base64 result.
        /// </summary>
        public void CriptaFile(string fn)
        {
          string filetesto = string.Empty;
          StreamReader sr = new StreamReader(fn);
          filetesto = sr.ReadToEnd();
          sr.Close();
          sr.Dispose();
          string cript = cry.EncryptData(filetesto);

          
          StreamWriter sw = new StreamWriter(fn);
          sw.Write(cript);
          sw.Close();
          sw.Dispose(); 
        }

        /// <summary>
        /// Reverses CriptaFile: the file must hold text that CriptaFile wrote with a Crypto built
        /// from the same key, and it is overwritten with the decrypted text.
        /// </summary>
        public void DeCriptaFile(string fn)
        {
            string filetesto = string.Empty;
            StreamReader sr = new StreamReader(fn);
            filetesto = sr.ReadToEnd();
            sr.Close();
            sr.Dispose();
            string decript = cry.DecryptData(filetesto);


            StreamWriter sw = new StreamWriter(fn);
            sw.Write(decript);
            sw.Close();
            sw.Dispose(); 
        }

    }


}
