// Stand-in for the maker's INI reader cynorix.ini.clsINIfdt, which can't be had: reads the Avance
// connection settings from a real INI file. Only the members the settings reader uses.
//
//   [sql]
//   prefix=       database prefix
//   server=       SQL Server
//   trusted=      1/true/yes/ja for Windows sign-in
//   login=
//   pwd=
//   [datasource]
//   fakt=         "sql" or a file database type, for the invoicing database
//   lic=          the same, for the licence database
//   [data]
//   path=         folder of the database files
using System;
using System.Collections.Generic;
using System.IO;

namespace cynorix.ini
{
    public class clsINIfdt
    {
        private readonly Dictionary<string, string> values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public clsINIfdt(string path)
        {
            string section = "";
            foreach (string raw in File.ReadAllLines(path))
            {
                string line = raw.Trim();
                if (line.Length == 0 || line.StartsWith(";") || line.StartsWith("#")) continue;
                if (line.StartsWith("[") && line.EndsWith("]"))
                {
                    section = line.Substring(1, line.Length - 2).Trim();
                    continue;
                }
                int eq = line.IndexOf('=');
                if (eq < 0) continue;
                values[section + "/" + line.Substring(0, eq).Trim()] = line.Substring(eq + 1).Trim();
            }
        }

        private string Value(string section, string key)
        {
            string value;
            return values.TryGetValue(section + "/" + key, out value) ? value : "";
        }

        public string sqlprefix { get { return Value("sql", "prefix"); } }
        public string sqlserver { get { return Value("sql", "server"); } }
        public bool sqltrusted
        {
            get
            {
                string v = Value("sql", "trusted").ToLowerInvariant();
                return v == "1" || v == "true" || v == "yes" || v == "ja";
            }
        }
        public string sqllogin { get { return Value("sql", "login"); } }
        public string sqlpwd { get { return Value("sql", "pwd"); } }
        public string datasourcefakt { get { return Value("datasource", "fakt"); } }
        public string datasourcelic { get { return Value("datasource", "lic"); } }
        public string dataPath { get { return Value("data", "path"); } }
    }
}
