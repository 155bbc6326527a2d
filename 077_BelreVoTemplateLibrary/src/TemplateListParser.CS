using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;

namespace BelreVo.TemplateLibrary
{
    class TemplateListParser
    {
        // List of menu elements
        public List<MenuElement> MenuElements { get; private set; }

        // We only expose this as TemplateList, not the parser
        public TemplateList GetTemplateList()
        {
            return new TemplateList(_templates, _lastModification);
        }

        // Calculate the MD5 sum of a file (hash)
        internal static string CalculateMD5FromStream(Stream stream)
        {
            using (var md5 = MD5.Create())
            {
                return BitConverter.ToString(md5.ComputeHash(stream)).Replace("-", "").ToLowerInvariant();
            }
        }

        // Calculate the MD5 sum of a file (hash)
        // Used for comparing the local file to what the server provides
        internal static string CalculateMD5FromFile(string filename)
        {
            try
            {
                using (Stream stream = System.IO.File.OpenRead(filename))
                {
                    return CalculateMD5FromStream(stream);
                }
            }
            catch (FileNotFoundException)
            {
                // Not an error
                return "";
            }
            catch (DirectoryNotFoundException)
            {
                // Not an error
                return "";
            }
            catch (Exception e)
            {
                TLLog.Error("Unexpected error hashing '" + filename + "'", e);
                return "";
            }
        }

        // Don't initialize from ctor - use factory method
        private TemplateListParser() { }

        // Version that parses a stream
        public static TemplateListParser FromStream(Stream stream)
        {
            TemplateListParser repo = new TemplateListParser();
            stream.Seek(0, SeekOrigin.Begin);
            string json = "";
            using (var reader = new StreamReader(stream))
            {
                json = reader.ReadToEnd();
            }
            repo.MenuElements = MenuElement.JsonToMenu(json);
            repo._lastModification = DateTime.Now;
            repo.BuildTemplateList();
            return repo;
        }
        
        // Initialize from a file
        public static TemplateListParser FromFile(string inputFile, IInputOutput impl)
        {
            TemplateListParser repo = new TemplateListParser();
            try
            {
                string json = impl.ReadAllText(inputFile);
                repo.MenuElements = MenuElement.JsonToMenu(json);
                repo._lastModification = impl.LastModification(inputFile);
                repo.BuildTemplateList();
            }
            catch (Exception e)
            {
                TLLog.Error("Failed to read template list from '" + inputFile + "'", e);
                return null;
            }

            return repo;
        }

        private void BuildTemplateList()
        {
            foreach (var menuElement in MenuElements)
            {
                if (menuElement.TemplateMetadata != null && !_templates.ContainsKey(menuElement.TemplateKey))
                {
                    _templates.Add(menuElement.TemplateKey, menuElement.TemplateMetadata);
                }
            }
        }


        private readonly Dictionary<string, TemplateMetadata> _templates = new Dictionary<string, TemplateMetadata>();
        private DateTime _lastModification = DateTime.MinValue;
    }
}
