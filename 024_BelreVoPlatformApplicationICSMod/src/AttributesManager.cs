/*
 * Keeps three layers of attributes for one chart object: user, build and style. When they share a
 * name, user wins over build and build wins over style. Alongside the layers, _attrsProperties
 * maps each attribute name to the chart properties parsed from the value that currently wins.
 * Every change goes through ChangeAttributeProperties, which reparses that value. Properties that
 * drop out and that nothing else in the state references are removed from the chart. Build and
 * user changes are first passed to the dispatcher, which can also keep a name out of the stored
 * layers. Update requests and reference checks walk the same property map after the property
 * library has evaluated it.
 */
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Attribute;
using BelreVo.Platform.Application.ICS.Model.Property;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Text;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class AttributesManager
    {
        private ICS_State _state;
        private ICS_Object _parentObject;
        /// <summary>
        /// Key is the attribute name. The value lists the properties parsed from the winning value,
        /// and a key is absent when that value parsed to nothing.
        /// </summary>
        private Dictionary<string, List<BaseFdsChartProperty>> _attrsProperties;
        private Attributes _userAttributes;
        private Attributes _buildAttributes;
        private Attributes _styleAttributes;

        protected ICS_Object ParentObject
        {
            get { return _parentObject; }
        }

        private readonly IAttributeDispatcher _attributeDispatcher;

        public AttributesManager(
            ICS_State state,
            ICS_Object obj,
            IAttributeDispatcher attributeDispatcher)
        {
            Contract.Requires(state != null);
            Contract.Requires(obj != null);
            Contract.Requires(attributeDispatcher != null);

            _state = state;
            _parentObject = obj;
            _attributeDispatcher = attributeDispatcher;

            _buildAttributes = new Attributes();
            _userAttributes = new Attributes();
            _styleAttributes = new Attributes();
            _attrsProperties = new Dictionary<string, List<BaseFdsChartProperty>>();
        }

        /// <summary>
        /// The map is swapped for an empty one before the loop, so the loop walks the old entries
        /// while the manager already holds none. Removed chart attributes are returned to the
        /// caller rather than raised to the property library as ChangeAttributeProperties does.
        /// </summary>
        public List<ChartAttribute> ClearAllAttributes()
        {
            var ret = new List<ChartAttribute>();

            var temp = _attrsProperties;
            _attrsProperties = new Dictionary<string, List<BaseFdsChartProperty>>();

            foreach (var kvp in temp)
            {
                foreach (var prop in kvp.Value)
                {
                    // Plain properties are checked directly. Dummy series properties are first
                    // expanded by the library into the concrete properties they stand for, and
                    // each of those is checked on its own.
                    if (prop is FdsChartProperty)
                    {
                        var p = prop as FdsChartProperty;

                        // Remove property from chart if nothing is referencing it.
                        if (_state.GetPropertyReferenceObjects(p).Count <= 0)
                        {
                            ret.AddRange(p.RemoveMyselfFromChart(_parentObject));
                        }
                    }
                    else if (prop is DummySeriesFdsChartProperty)
                    {
                        foreach (var p in _state.GetPropertyLibrary().ConvertDummySeriesProperty(prop as DummySeriesFdsChartProperty, _parentObject))
                        {
                            // Remove property from chart if nothing is referencing it.
                            if (_state.GetPropertyReferenceObjects(p).Count <= 0)
                            {
                                ret.AddRange(p.RemoveMyselfFromChart(_parentObject));
                            }
                        }
                    }
                }
            }

            _buildAttributes.Clear();
            _userAttributes.Clear();
            _styleAttributes.Clear();

            return ret;
        }

        #region Build Attributes
        public virtual void SetBuildAttributes(Dictionary<string, string> buildAttrs)
        {
            foreach (var e in buildAttrs)
            {
                ChangeBuildAttribute(e.Key, e.Value);
            }
        }

        public void SetBuildAttributes(IList<string> buildAttrs)
        {
            SetBuildAttributes(Attributes.GetAttrsAsDictionary(buildAttrs));
        }

        public virtual IList<string> GetBuildAttributes()
        {
            return _buildAttributes.GetAllAttributes();
        }

        /// <summary>
        /// The dispatcher sees every build change, even for names it bans from storage. Properties
        /// are reparsed only when no user value exists for the name, because a user value would win
        /// and its properties must stay.
        /// </summary>
        public virtual void ChangeBuildAttribute(string attrName, string attrValue)
        {
            _attributeDispatcher.DispatchAttribute(attrName, attrValue);
            if (!_attributeDispatcher.IsAttributeBannedFromAttributesManager(attrName))
            {
                _buildAttributes.Change(attrName, attrValue);
            }

            if (!_userAttributes.ContainsKey(attrName))
            {
                ChangeAttributeProperties(attrName, attrValue);
            }
        }

        public void ChangeBuildAttribute(string nameValue)
        {
            var temp = Attributes.GetAttrAsPair(nameValue);
            ChangeBuildAttribute(temp.Key, temp.Value);
        }

        /// <summary>
        /// Reparsing with an empty value orphans the name's properties unless a user value
        /// overrides them. A style value under the same name is not reparsed here.
        /// </summary>
        public void RemoveBuildAttribute(string attrName)
        {
            if (!_userAttributes.ContainsKey(attrName))
            {
                ChangeAttributeProperties(attrName, string.Empty);
            }

            _buildAttributes.Remove(attrName);
        }
        #endregion

        #region User Attributes

        public virtual void SetUserAttributes(Dictionary<string, string> userAttrs)
        {
            foreach (var e in userAttrs)
            {
                ChangeUserAttribute(e.Key, e.Value);
            }
        }

        public void SetUserAttributes(IList<string> userAttrs)
        {
            SetUserAttributes(Attributes.GetAttrsAsDictionary(userAttrs));
        }

        public virtual IList<string> GetUserAttributes()
        {
            return _userAttributes.GetAllAttributes();
        }

        /// <summary>
        /// Names are gathered first and changed in a second loop. ChangeAttributeProperties adds
        /// and removes keys of _attrsProperties, and doing that while enumerating it would throw
        /// InvalidOperationException.
        /// </summary>
        public void ClearUserAttributes()
        {
            var attrNames = new List<string>();
            foreach (var pair in _attrsProperties)
            {
                if (_userAttributes.ContainsKey(pair.Key))
                {
                    attrNames.Add(pair.Key);
                }
            }

            foreach (var name in attrNames)
            {
                ChangeAttributeProperties(name, string.Empty);
            }

            _userAttributes.Clear();
        }

        /// <summary>
        /// The user layer is on top, so its properties are always reparsed regardless of the other
        /// layers.
        /// </summary>
        public virtual void ChangeUserAttribute(string attrName, string attrValue)
        {
            _attributeDispatcher.DispatchAttribute(attrName, attrValue);
            if (!_attributeDispatcher.IsAttributeBannedFromAttributesManager(attrName))
            {
                _userAttributes.Change(attrName, attrValue);
            }

            ChangeAttributeProperties(attrName, attrValue);
        }

        public void ChangeUserAttribute(string nameValue)
        {
            var temp = Attributes.GetAttrAsPair(nameValue);
            ChangeUserAttribute(temp.Key, temp.Value);
        }

        public void RemoveUserAttribute(string attrName)
        {
            ChangeAttributeProperties(attrName, string.Empty);
            _userAttributes.Remove(attrName);
        }
        #endregion

        #region Style Attributes
        public void SetStyleAttributes(Dictionary<string, string> styleAttrs)
        {
            foreach (var e in styleAttrs)
            {
                ChangeStyleAttribute(e.Key, e.Value);
            }
        }

        public void SetStyleAttributes(IList<string> styleAttrs)
        {
            SetStyleAttributes(Attributes.GetAttrsAsDictionary(styleAttrs));
        }

        public bool TryGetAttributeValue(string attrName, out string attrValue)
        {
            return TryGetAttributeValue(attrName, out attrValue, true, true, true);
        }

        /// <summary>
        /// Layers are searched from user to build to style, and the first hit wins. For example,
        /// with no user value, build "A"="1" and style "A"="2", the result is "1". With inBuild
        /// false, the result is "2".
        /// </summary>
        public virtual bool TryGetAttributeValue(string attrName, out string attrValue, bool inStyle, bool inBuild, bool inUser)
        {
            attrValue = null;
            if (inUser && _userAttributes.TryGetValue(attrName, out attrValue))
            {
                return true;
            }

            if (inBuild && _buildAttributes.TryGetValue(attrName, out attrValue))
            {
                return true;
            }

            if (inStyle && _styleAttributes.TryGetValue(attrName, out attrValue))
            {
                return true;
            }

            return false;
        }

        public IList<string> GetStyleAttributes()
        {
            return _styleAttributes.GetAllAttributes();
        }

        /// <summary>
        /// Only names whose winning value comes from the style layer have their properties cleared.
        /// Names also held by user or build keep their properties.
        /// </summary>
        public void ClearStyleAttributes()
        {
            var attrNames = new List<string>();
            foreach (var pair in _attrsProperties)
            {
                if (!_userAttributes.ContainsKey(pair.Key) && !_buildAttributes.ContainsKey(pair.Key) && _styleAttributes.ContainsKey(pair.Key))
                {
                    attrNames.Add(pair.Key);
                }
            }

            foreach (var name in attrNames)
            {
                ChangeAttributeProperties(name, string.Empty);
            }

            _styleAttributes.Clear();
        }

        /// <summary>
        /// Unlike the build and user paths, style changes skip the dispatcher and are stored
        /// whatever the name.
        /// </summary>
        public void ChangeStyleAttribute(string attrName, string attrValue)
        {
            _styleAttributes.Change(attrName, attrValue);
            if (!_userAttributes.ContainsKey(attrName) && !_buildAttributes.ContainsKey(attrName))
            {
                ChangeAttributeProperties(attrName, attrValue);
            }
        }

        public void RemoveStyleAttribute(string attrName)
        {
            if (!_userAttributes.ContainsKey(attrName) && !_buildAttributes.ContainsKey(attrName))
            {
                ChangeAttributeProperties(attrName, string.Empty);
            }

            _styleAttributes.Remove(attrName);
        }
        #endregion

        /// <summary>
        /// Each attribute's property list is expanded by the library, together with the properties
        /// it depends on, and every resulting property queues its own requests into the shared
        /// group.
        /// </summary>
        public void RequestUpdate(DataRequestGroup fqlRequests)
        {
            foreach (var pair in _attrsProperties)
            {
                // Convert all chart properties and their dependents into chart formulas
                foreach (var p in _state.GetPropertyLibrary().EvaluateBaseProperty(pair.Value, _parentObject))
                {
                    p.RequestUpdate(_parentObject, fqlRequests);
                }
            }
        }

        /// <summary>
        /// Mirrors RequestUpdate over the same expanded properties, so the two must see the same
        /// map between the request and process steps.
        /// </summary>
        public void ProcessUpdate(DataRequestGroup fqlRequests)
        {
            foreach (var pair in _attrsProperties)
            {
                // Convert all chart properties and their dependents into chart formulas
                foreach (var p in _state.GetPropertyLibrary().EvaluateBaseProperty(pair.Value, _parentObject))
                {
                    p.ProcessUpdate(_parentObject, fqlRequests);
                }
            }
        }

        #region Copy
        /// <summary>
        /// Style is copied straight across, so the source's style values overwrite the target's.
        /// For build and user, the target's own values are snapshotted, the source's values are
        /// applied, and then the snapshot is reapplied. As a result, the target keeps its own value
        /// on a clash: target user X=1 with source user X=2 ends with X=1.
        /// </summary>
        public void CopyAttributesTo(AttributesManager mgr)
        {
            mgr.SetStyleAttributes(GetStyleAttributes());

            // Make sure to write back all of the user attributes first so it's not overwritten.
            var attrs = mgr.GetBuildAttributes();
            mgr.SetBuildAttributes(GetBuildAttributes());
            mgr.SetBuildAttributes(attrs);

            attrs = mgr.GetUserAttributes();
            mgr.SetUserAttributes(GetUserAttributes());
            mgr.SetUserAttributes(attrs);
        }
        #endregion

        /// <summary>
        /// Evaluate reference between property.
        /// Let's say we have inprop referencing "PageOffset" and user later call
        /// RemoveProperty on "PageOffSet". RemoveProperty calls IsPropertyReferenced
        /// on all properties on this chart. We will find inprop is referencing the 
        /// "PageOffset".
        /// </summary>
        /// <param name="p"></param>
        /// <returns>If there exists a property whose dependentVariable is this property</returns>
        public bool IsPropertyReferenced(FdsChartProperty p)
        {
            // A match counts either when the evaluated property is p itself or when its formula
            // mentions p.
            foreach (var pair in _attrsProperties)
            {
                foreach (var checkingProp in _state.GetPropertyLibrary().EvaluateBaseProperty(pair.Value, _parentObject))
                {
                    if (checkingProp == p)
                    {
                        return true;
                    }

                    if (checkingProp.DoesPropertyFormulaContains(p, _parentObject))
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        #region Deprecate Attribute
        /// <summary>
        /// Builds a new map so _attrsProperties is not modified while being enumerated. Dummy
        /// series properties with a V2 name are swapped for new ones, and the rest are kept as they
        /// are.
        /// </summary>
        public void ReplaceV1CompSeriesPropertiesWithV2()
        {
            var attrProps = new Dictionary<string, List<BaseFdsChartProperty>>();

            foreach (var pair in _attrsProperties)
            {
                var props = new List<BaseFdsChartProperty>();
                foreach (var p in pair.Value)
                {
                    if (p is DummySeriesFdsChartProperty)
                    {
                        string v2PropertyName = _state.GetPropertyLibrary().SeriesProperties.GetV2PropertyNameFromV1(p as DummySeriesFdsChartProperty);
                        if (string.IsNullOrEmpty(v2PropertyName))
                        {
                            props.Add(p);
                        }
                        else
                        {
                            props.Add(new DummySeriesFdsChartProperty(v2PropertyName));

                            // We don't need to regenerate the FDSCodes here, since
                            // this step will always be followed by ReparseProperties.
                            var buildAttribute = string.Empty;
                            if (_buildAttributes.TryGetValue(pair.Key, out buildAttribute))
                            {
                                // String.Replace swaps every occurrence of the old name in the
                                // build value. Only the build layer's text is rewritten; user and
                                // style values are left as they are.
                                buildAttribute = buildAttribute.Replace(p.Name, v2PropertyName);
                                _buildAttributes.Change(pair.Key, buildAttribute);
                            }
                        }
                    }
                    else
                    {
                        props.Add(p);
                    }
                }

                attrProps.Add(pair.Key, props);
            }

            _attrsProperties = attrProps;
        }
        #endregion

        #region Property

        /// <summary>
        /// Each attribute's value is rebuilt from its property names wrapped in angle brackets, for
        /// example P and Q become "&lt;P&gt;&lt;Q&gt;", and then parsed again. Results are gathered
        /// in a separate map and written back afterwards, and keys whose parse is empty are
        /// removed.
        /// </summary>
        public void ReparseProperties()
        {
            var attrPropsKeyPair = new Dictionary<string, List<BaseFdsChartProperty>>();

            foreach (var pair in _attrsProperties)
            {
                var attrValue = new StringBuilder();

                foreach (var prop in pair.Value)
                {
                    attrValue.Append("<").Append(prop.Name).Append(">");
                }
                List<BaseFdsChartProperty> props = _state.GetPropertyLibrary().ParseToBaseProperty(attrValue.ToString());

                attrPropsKeyPair.Add(pair.Key, props);
            }

            foreach (var pair in attrPropsKeyPair)
            {
                if (pair.Value.Count > 0)
                {
                    _attrsProperties[pair.Key] = pair.Value;
                }
                else
                {
                    _attrsProperties.Remove(pair.Key);
                }
            }
        }

        /// <summary>
        /// Any list entry that is p is replaced with a placeholder carrying p's name. The list
        /// elements are assigned in place, which leaves the dictionary's keys unchanged and so is
        /// allowed while enumerating it.
        /// </summary>
        public void ChangeChartPropertyName(FdsChartProperty p)
        {
            foreach (var pair in _attrsProperties)
            {
                for (int i = 0; i < pair.Value.Count; ++i)
                {
                    if (pair.Value[i] == p)
                    {
                        pair.Value[i] = new NonExistingFdsChartProperty(p.Name);
                    }
                }
            }
        }

        /// <summary>
        /// An empty value parses to no properties and removes the key. Properties present before
        /// but not after are found with Except, which compares by equality. Those that nothing in
        /// the state references are removed from the chart. The removed chart attributes are then
        /// passed to the property library even when the list is empty.
        /// </summary>
        private void ChangeAttributeProperties(string attrsName, string attrsValue)
        {
            var propLibrary = _state.GetPropertyLibrary();
            List<BaseFdsChartProperty> oldProps;
            if (!_attrsProperties.TryGetValue(attrsName, out oldProps))
            {
                oldProps = new List<BaseFdsChartProperty>();
            }

            List<BaseFdsChartProperty> newProps = propLibrary.ParseToBaseProperty(attrsValue);
            if (newProps.Count == 0)
            {
                _attrsProperties.Remove(attrsName);
            }
            else
            {
                _attrsProperties[attrsName] = newProps;
            }

            List<BaseFdsChartProperty> orphanProps = oldProps.Except(newProps).ToList();
            var removedAttrs = new List<ChartAttribute>();
            foreach (var p in orphanProps)
            {
                if (p is FdsChartProperty)
                {
                    var fp = p as FdsChartProperty;
                    // Remove property from chart if nothing is referencing it.
                    if (_state.GetPropertyReferenceObjects(fp).Count <= 0)
                    {
                        removedAttrs.AddRange(fp.RemoveMyselfFromChart(_parentObject));
                    }
                }
                else if (p is DummySeriesFdsChartProperty)
                {
                    foreach (var fp in propLibrary.ConvertDummySeriesProperty(p as DummySeriesFdsChartProperty, _parentObject))
                    {
                        // Remove property from chart if nothing is referencing it.
                        if (_state.GetPropertyReferenceObjects(fp).Count <= 0)
                        {
                            removedAttrs.AddRange(fp.RemoveMyselfFromChart(_parentObject));
                        }
                    }
                }
            }
            // Tell State to process redundant properties.
            propLibrary.RaiseRemovePropertiesFromFdsChart(removedAttrs);
        }
        #endregion
    }
}
