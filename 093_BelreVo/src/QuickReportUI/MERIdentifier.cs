/*
 * Wraps the library Identifier with an isindex flag. Its constructors build one from another
 * MERIdentifier, a plain Identifier or a TAItem, copying id, name and properties each time.
 */
namespace QuickReportUI {
    class MERIdentifier : BelreVo.QRLib.Data.Identifier {
        public MERIdentifier() {
            // A default-built identifier counts as a non-index item until isindex is set.
            this.isindex = false;
        }

        public MERIdentifier(MERIdentifier identifier) {
            this.id = identifier.id;
            this.name = identifier.name;
            this.isindex = identifier.isindex;
            this.properties = identifier.properties;
        }

        /// <summary>
        /// The flag comes from the caller and defaults to false, so it is never read from the
        /// source identifier itself.
        /// </summary>
        public MERIdentifier(BelreVo.QRLib.Data.Identifier identifier, bool isindex_ = false) {
            this.id = identifier.id;
            this.name = identifier.name;
            this.isindex = isindex_;
            this.properties = identifier.properties;
        }

        public MERIdentifier(BelreVo.QRLib.UI.Controls.TAItem taitem) {
            this.id = taitem.id;
            this.name = taitem.name;
            this.isindex = taitem.isindex;
            this.properties = taitem.properties;
        }

        public bool isindex { get; set; }
    }
}
