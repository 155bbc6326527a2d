using System.Collections.Generic;
using BelreVo.Platform.ApplicationInterface;

namespace ScriptBuilder
{
  /// <summary>
  ///   Serves to do the translation in ScriptBuilder.TryReadState so the ViewModel itself just has to consume the object rather than process the state.
  ///   TranslatedState object houses <key, newvalue> pairs between process and viewmodel.
  /// </summary>
  class TranslatedState
  {
    private IApplicationState _state;
    public Dictionary<string, string> Values;

    public TranslatedState(IApplicationState state)
    {
      _state = state;
      Values = new Dictionary<string, string>();
    }

    /// <summary>
    ///   Precondition: key must be a CAPs string and a valid state
    /// </summary>
    private string TryRead(string argKey)
    {
      // Starts empty so a key the state never wrote yields an empty string rather than null,
      // assuming Read leaves the out value alone on a miss.
      string ret = string.Empty;
      _state.Read(argKey, out ret);
      return ret;
    }

    public void Load(bool firstLoad = false)
    {
      string action = TryRead("ACTION");
      switch (action)
      {
        case "ADD":
        case "ADD_TO_CURRENT":
        case "ADD_TO_NEW":
          string name = TryRead("EDIT_SCRIPT_NAME");
          string componentDef = TryRead("ADD_COMPONENT");
          // Both ADD entries are written only when a script name was read; ADD_COMPONENT may still
          // be empty.
          if (!string.IsNullOrEmpty(name))
          {
            Values.Add("ADD", name);
            Values.Add("ADD_COMPONENT", componentDef);
          }
          break;
        case "UPDATE_ITEM_ID":
          string itemId = TryRead("GUID");
          string updateCompDef = TryRead("UPDATE_COMPONENT");
          // The update is recorded only when both the GUID and the component definition are
          // present; the other three values may be empty.
          if (!string.IsNullOrEmpty(itemId) && !string.IsNullOrEmpty(updateCompDef))
          {
            string description = TryRead("ITEM_DESCRIPTION");
            string document = TryRead("DOCUMENT_NAME");
            string errorStr = TryRead("ERROR_STRING");
            // Dictionary.Add throws on a repeated key, so calling Load twice on one instance fails
            // when the same branch runs again.
            Values.Add("UPDATE_ITEM_ID", itemId);
            Values.Add("UPDATE_ITEM_ID_COMPDEF", updateCompDef);
            Values.Add("UPDATE_ITEM_ID_DESCRIPTION", description);
            Values.Add("UPDATE_ITEM_ID_DOCUMENT", document);
            Values.Add("UPDATE_ITEM_ID_ERROR", errorStr);
          }
          break;
        // An unknown non-empty action adds nothing, and an empty action adds LOAD only on the
        // first load.
        default:
          //load editing script
          if (string.IsNullOrEmpty(action) && firstLoad)
          {
            string readInSB =
                  TryRead("SB_WORKSPACE_SERIALIZED_SCRIPT");
            if (!string.IsNullOrEmpty(readInSB))
            {
              Values.Add("LOAD", readInSB);
            }
            else
            {
              // "DEFAULT" stands in for a missing saved script, so consumers see LOAD present
              // either way.
              Values.Add("LOAD", "DEFAULT");
            }
          }
          break;
      }
    }
  }
}
