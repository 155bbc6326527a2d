/*
 * Hands out small integer ids for font name and size pairs through a static cache, and records
 * per-character positions that refer to a font by such an id. GetFontId reuses the font already
 * cached under the same key, or creates one that takes the next value of a shared counter.
 * GetFontListAndClearCache returns every font created since its last call and resets both the
 * cache and the counter, so ids start again at 0 and are unique only within one batch. The font
 * struct serializes to XML with short attribute names.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using BelreVo.SDM.Lib.Models;

namespace BelreVo.SDM.WPF.Model.General
{
    public struct SdmPdfCharacter
    {
        public char Character { get; set; }

        public Rect Location { get; set; }

        public int Index { get; set; }

        /// <summary>
        /// To allow look-up of character's fonts.
        /// </summary>
        public int FontId { get; set; }

        public SdmPdfCharacter(char character, Rect location, int index, int fontId)
            : this()
        {
            Character = character;
            Location = location;
            Index = index;
            FontId = fontId;
        }
    }

    [XmlRoot("DFontInfo", Namespace = "", IsNullable = false)]
    public struct SdmPdfFont
    {
        [XmlAttribute("id")]
        public int Id { get; set; }

        private string _name;

        [XmlAttribute("nm")]
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        private int _size;

        [XmlAttribute("sz")]
        public int Size
        {
            get { return _size; }
            set { _size = value; }
        }

        private static Dictionary<string, SdmPdfFont> _fontCache = new Dictionary<string, SdmPdfFont>();

        private long _color;

        private static int _id;

        [XmlAttribute("clr")]
        public long Color
        {
            get { return _color; }
            set { _color = value; }
        }

        public static int GetFontId(string name, int size)
        {
            SdmPdfFont font;
            // The cache key is the name with the size appended, so "Arial" at size 12 gives the
            // key "Arial12".
            string key = name + size;
            if (!_fontCache.TryGetValue(key, out font))
            {
                font = new SdmPdfFont(name, size);
                _fontCache.Add(key, font);
            }

            return font.Id;
        }

        public static List<SdmPdfFont> GetFontListAndClearCache()
        {
            // Both the cache and the id counter are static, so this list holds fonts requested by
            // every caller since the previous reset.
            List<SdmPdfFont> result = _fontCache.Values.ToList();
            _fontCache.Clear();
            _id = 0;
            return result;
        }

        private SdmPdfFont(string name, int size) : this()
        {
            Name = name;
            Size = size;
            Color = 0;
            // The id is read before the counter is incremented, so the first font created after a
            // reset gets id 0, the next one 1, and so on.
            Id = _id++;
        }
    }
}
