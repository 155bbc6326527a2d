namespace BelreVo.Utilities.Office.Word
{

    /// <summary>
    /// A class to represent an Active Object Selection Info with reference to the Base Selection Info class
    /// 
    /// Contains a helper property <see cref="ActiveObjectType"/> to easily see what type of Active Object is being referenced
    ///  ActiveObjectType will only have a value if Type==OfficeSelectionType.Other
    /// </summary>
    public class WordActiveObjectSelectionInfo : OfficeSelectionInfoBase
    {
        readonly IActiveObjectSelection _selectedObject;

        public WordActiveObjectSelectionInfo(IActiveObjectSelection selection)
        {
            _selectedObject = selection;
        }

        public override OfficeSelectionType Type
        {
            get
            {
                // Charts and any other kinds map to Other.
                switch (_selectedObject.Type)
                {
                    case ActiveObjectSelectionType.LinkedItem:
                        return OfficeSelectionType.LinkedItem;
                    

                    case ActiveObjectSelectionType.WordActiveField:
                        return OfficeSelectionType.ActiveField;
                }
                return OfficeSelectionType.Other;
            }
        }

        public override OfficeSelectionApplication Application
        {
            get { return OfficeSelectionApplication.Word; }
        }

        public override object SelectedObject
        {
            get { return _selectedObject; }
        }

        public override bool IsSameAs(OfficeSelectionInfoBase compareObject)
        {
            if (!base.IsSameAs(compareObject))
                return false;

            // A null on only one side means different selections.
            if (SelectedObject != null && compareObject.SelectedObject == null ||
                SelectedObject == null && compareObject.SelectedObject != null)
                return false;

            var excelObj = compareObject as WordActiveObjectSelectionInfo;
            if (excelObj == null)
                return false;

            // Compares the wrapped objects, so field value changes count as different.
            return _selectedObject.IsSameAs(excelObj._selectedObject);
        }

    }
}
