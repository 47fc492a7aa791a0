/*
 * Holds the service's shared helpers: typed settings read from config.xml through one static
 * ConfigManager, a static Crypto for the stored user name, string-cutting helpers for parsing text
 * messages, and an append-only text log. Each property getter reads the raw string, maps null or
 * empty to a default with IfNull, then converts it. Setters save back, which also refreshes
 * config.xml.bak.
 */
using System;
using System.ServiceProcess;
using Microsoft.Win32;
using Microsoft.VisualBasic;

namespace JalleRiaService
{
    public class Globals
    {
        //-------------
        //CONFIGURAZIONE
        public static string FileConfigurazione = My.MyProject.Application.Info.DirectoryPath + @"\config.xml";
        /// <summary>
        /// Created on first use of Globals; passing true makes every property setter back up the
        /// file before writing.
        /// </summary>
        static ConfigManager CR = new ConfigManager(FileConfigurazione, true);
        static Crypto Cry = new Crypto("<ENCRYPTION_KEY>"); //chiave di cifratura

        public Globals()
        {
        }


        #region VARIABILI LEGGIBILI DAL FILE

        /// <summary>codice_di_attivazione</summary>
        public static string CodiceAttivazione
        {
            get { return IfNull(CR.LeggiValoreConfig("CodiceAttivazione"), ""); }
            set { }
        }
        /// <summary>utenteblog</summary>
        public static string UtenteBlog
        {
            // The stored value is Base64 ciphertext decrypted with Cry; an entry that is not valid
            // Base64 makes the getter throw.
            get { return IfNull(Cry.DecryptData(CR.LeggiValoreConfig("UtenteBlog")), ""); }
        }
        /// <summary>ServerSysLog</summary>
        public static bool ServerSysLog
        {
            // Convert.ToBoolean accepts "True" or "False" in any case; a missing entry falls back
            // to "False", while any other text throws FormatException.
            get { return System.Convert.ToBoolean(IfNull(CR.LeggiValoreConfig("ServerSysLog"), Convert.ToString(false))); }
        }
        /// <summary>TempoCiclo</summary>
        public static int TempoCiclo
        {
            // A missing entry gives 15 minutes; non-numeric text throws FormatException, which
            // Blog.OnStart logs.
            get { return System.Convert.ToInt32(IfNull(CR.LeggiValoreConfig("TempoCiclo"), System.Convert.ToString(15))); }
            set { CR.SalvaConfig("TempoCiclo", Convert.ToString(value)); }
        }
        /// <summary>WizardIniziale</summary>
        public static bool WizFinito
        {
            get { return System.Convert.ToBoolean(IfNull(CR.LeggiValoreConfig("WizFinito"), Convert.ToString(false))); }
            set { CR.SalvaConfig("WizFinito", Convert.ToString(value)); }
        }
        /// <summary>cancella log a monte ogni ciclo</summary>
        public static bool AzzeraLog
        {
            get { return System.Convert.ToBoolean(IfNull(CR.LeggiValoreConfig("AzzeraLog"), Convert.ToString(true))); }
            set { CR.SalvaConfig("AzzeraLog", Convert.ToString(value)); }
        }
        #endregion


        #region FUNZIONI DI GESTIONE
        /// <summary>Preleva la prima parte della stringa prima del ritorno carrello o altro carattere</summary>
        public static string GetStringa(string testo, string FinoA)
        {
            // Returns the characters before the first occurrence of the one-character FinoA, using
            // 1-based Mid; "ab\rcd" with "\r" gives "ab", and with no occurrence the whole text
            // comes back.
            if (string.IsNullOrEmpty(testo))
            {
                return "";
            }
            if (string.IsNullOrEmpty(FinoA))
            {
                return "";
            }
            int Inizio = 1;
            int Fine = testo.Length;
            // Reading the first character before the loop means text that starts with FinoA skips
            // the loop and returns "".
            string Carattere = Strings.Mid(testo, Inizio, 1);
            string Result = "";
            while (Inizio <= Fine & Carattere != FinoA)
            {
                Carattere = Strings.Mid(testo, Inizio, 1);
                if (Carattere != FinoA) Result = Result + Carattere;
                Inizio = Inizio + 1;
            }
            return Result;
        }

        public static string GetStringaLeft(string testo, string FinoA)
        {
            // Mirror of GetStringa from the right: "user: bob" with " " gives "bob", the text
            // after the last FinoA.
            if (string.IsNullOrEmpty(testo))
            {
                return "";
            }
            if (string.IsNullOrEmpty(FinoA))
            {
                return "";
            }
            int Inizio = 1;
            int Fine = testo.Length;
            string Carattere = Strings.Mid(testo, Fine, 1);
            string Result = "";
            while (Fine >= Inizio & Carattere != FinoA)
            {
                Carattere = Strings.Mid(testo, Fine, 1);
                if (Carattere != FinoA) Result = Carattere + Result;
                Fine = Fine - 1;
            }
            return Result;
        }

        public static string CercaInMessaggio(string messaggio, string voce, string chiave)
        {
            string Result = string.Empty;

            // Only messaggio is lower-cased, so voce must be given in lower case to match, and the
            // result is lower case too.
            if (messaggio.ToLower().Contains(voce))
            {
                Int32 doveè = messaggio.ToLower().IndexOf(voce);
                string base1 = messaggio.ToLower().Substring(doveè);
                // Example: "Host: PC1\r\nUser: Bob" with voce "user" and chiave " " gives base1
                // "user: bob", base2 "user: bob" and Result "bob".
                string base2 = GetStringa(base1, "\r");
                Result = GetStringaLeft(base2, chiave);
                // GetStringaLeft returns "" when base2 ends with chiave or chiave is empty; the
                // whole remainder from voce onward, not cut at \r, is returned instead.
                if (Result == "") { Result = base1; }
            }
            return Result;
        }

        public static string IfNull(object valore, string valorenull = "")
        {
            string result;
            // Null, DBNull and values whose text is empty all count as missing.
            if (valore != null && valore != DBNull.Value && valore.ToString() != string.Empty)
            {
                result = valore.ToString();
            }
            else
            {
                result = valorenull;
            }
            return result;
        }

        #endregion

        public static void ScriviTxt(string Testo)
        {
            System.IO.StreamWriter objStreamWriter;
            string logFile = My.MyProject.Application.Info.DirectoryPath + @"\reg.log";

            // The file is opened and closed on each call, so each line reaches disk at once,
            // written as local time, " - ", then the text.
            if (!System.IO.File.Exists(logFile))
                objStreamWriter = System.IO.File.CreateText(logFile);
            else
                objStreamWriter = System.IO.File.AppendText(logFile);

            objStreamWriter.WriteLine(DateTime.Now.ToString() + " - " + Testo);
            objStreamWriter.Flush();
            objStreamWriter.Close();
        }

    }
}
