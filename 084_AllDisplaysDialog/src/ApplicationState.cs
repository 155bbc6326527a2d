using System;
using System.Collections.Generic;
using BelreVo.Platform.ApplicationInterface;
using Newtonsoft.Json;

// This class is used for deserializing objects passed in from the host application
namespace AllDisplaysDialog
{
    public class ApplicationState
    {
        // Instances of this class are stored in ApplicationState.Tabs. When an instance
        // of a TabState is used to represent a folder, the Children property is non-null;
        // when it represents a view, Children is null but the IsFolder, TypeId, Id and FullName
        // properties are set.
        public class TabState
        {
            public List<TabState> Children;

            public string Name;

            public string Id;

            public string TypeId;

            public string FullName;

            public string IconText;

            public uint Background;

            public uint Foreground;
        }

        private string         activeTab   = string.Empty;
        private string         workspacePath = string.Empty;
        public List<TabState> Tabs = new List<TabState>();
        bool openOutside;
        private HashSet<String> _PopupComponents;

        private Dictionary<string, List<String> > profileListMap = new Dictionary<string, List<string> >();

        public ApplicationState()
        {

        }

        /// <summary>
        /// Any failure is logged and the remaining fields keep their defaults, so a bad value
        /// leaves later keys unread.
        /// </summary>
        public ApplicationState(IApplicationState state)
        {
            try
            {
                ActiveTab = state.Read("ActiveTabName");
                WorkspacePath = state.Read("WorkspacePath").Replace("fnord",""); //strip fnord if in the path so it doesn't get persisted in the next golden master.
                ProfileListMap = ParseProfileListsJSON(state.Read("ProfileLists"));
                string tabsJson;
                // Tabs stay an empty list when the key is missing or empty.
                if (state.Read("Tabs", out tabsJson) && !string.IsNullOrEmpty(tabsJson))
                {
                    Tabs = ParseTabsJSON(tabsJson);
                }

	            string popupComponentsJson;
	            if (state.Read("PopupComponents", out popupComponentsJson))
	            {
				//if the light returns nothing for this key then this is the first time this dialog is being launched.
		            if (!String.IsNullOrEmpty(popupComponentsJson))
		            {
						PopupComponents = ParsePopupComponentsJSON(popupComponentsJson);  
		            }
	            }

                // The inside/outside choice comes from saved user settings, not from host state.
                OpenOutside    = (bool)Properties.Settings.Default["OpenDisplaysOutsideBelrevo"];
            } catch(Exception e)
            {
                Logger.LogException(e, "exception while deserializing application state");
            }
        }


        public string ActiveTab
        {
            get { return activeTab; }
            private set
            {
                if (value != null)
                    activeTab = value;
                else
                    activeTab = string.Empty;
            }
        }


        

        public string WorkspacePath
        {
            get { return workspacePath; }
            private set
            {
                if (value != null)
                    workspacePath = value;
                else
                    workspacePath = string.Empty;
            }
        }

        public bool OpenOutside
        {
            get { return openOutside; }
            private set { openOutside = value; }
        }

		//the outside a popup box dialog is a bit unique so we aren't going to ever put this into a user setting.
	    public HashSet<String> PopupComponents
	    {
		    // Created on first access, so callers never get null.
		    get
		    {
			    if (_PopupComponents == null)
			    {
				    _PopupComponents = new HashSet<string>();
			    }
			    return _PopupComponents;
		    }
		    set { _PopupComponents = value; }
	    }

	    private static HashSet<String> ParsePopupComponentsJSON(string popupComponentsJson)
	    {
		    String[] profileArray = JsonConvert.DeserializeObject<String[]>(popupComponentsJson);
			HashSet<String> ret = new HashSet<string>( );

		    // JSON null yields an empty set; duplicate names collapse into one entry.
		    if (profileArray != null)
		    {
				foreach (String compName in profileArray)
			    {
					ret.Add(compName); 
			    }		    
		    }
		    
		    return ret;
	    }

	    public Dictionary<string, List<String> > ProfileListMap
        {
            get { return profileListMap; }
            private set
            {
                // A null map, as from a JSON null, is replaced with an empty dictionary.
                if (value != null)
                    profileListMap = value;
                else
                    profileListMap = new Dictionary<string, List<string>>();
            }
        }
    
        private static List<TabState> ParseTabsJSON(string tabsJson)
        {
           return JsonConvert.DeserializeObject<List<TabState>>(tabsJson);
        }

        private static Dictionary<string, List<string>> ParseProfileListsJSON(string profileListsJSON)
        {
            // Bad JSON is logged and gives an empty map, so it does not abort reading the other
            // keys.
            try
            {
                return JsonConvert.DeserializeObject<Dictionary<string, List<string>>>(profileListsJSON);
            }
            catch (Exception e)
            {
                Logger.LogException(e, "exception while parsing json profile lists");
                return new Dictionary<string, List<string>>();
            }
        }
    }
}
