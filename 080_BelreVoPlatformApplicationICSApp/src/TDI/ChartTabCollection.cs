/*
 * Keeps the ordered list of chart tabs, which tab is active and whether the tab strip is visible.
 * The class tracks the active tab itself as tabs are added and removed. Outside code only reads
 * the list through IChartTabCollection, since the mutators are internal. A private Json.NET
 * converter saves the tabs, the active tab as an integer position and the visibility flag. On load
 * it rebuilds the collection directly, bypassing those mutators.
 */
namespace BelreVo.Platform.Application.ICS.Application.TDI
{
	using Core;
	using Newtonsoft.Json;
	using Newtonsoft.Json.Linq;
	using System;
	using System.Collections;
	using System.Collections.Generic;
	using System.Linq;

	/// <summary>
	/// OptIn serialization together with the nested Converter means the converter alone decides
	/// which JSON properties are read and written.
	/// </summary>
	[JsonObject(MemberSerialization.OptIn)]
	[JsonConverter(typeof(Converter))]
	internal class ChartTabCollection : ObservableCollectionBase<IChartTab>, IChartTabCollection
	{
		private bool _isVisible;
		/// <summary>
		/// Typed as ChartTab rather than IChartTab, so the Active setter and the converter must
		/// cast before storing into it.
		/// </summary>
		private ChartTab _activeTab;

		public bool IsVisible
		{
			get { return _isVisible; }
			internal set { SetProperty(ref _isVisible, value); }
		}

		public IChartTab Active
		{
			get
			{
				var result = _activeTab;
				// Promises that a non-empty collection always reports an active tab; Add, Remove
				// and ReadJson each assign one to uphold this.
				System.Diagnostics.Contracts.Contract.Ensures(Count == 0 || result != null);
				return result;
			}

			internal set
			{
				// The cast below would throw for any other IChartTab implementation, so only
				// ChartTab instances or null are accepted.
				System.Diagnostics.Contracts.Contract.Requires(value == null || value is ChartTab);
				SetProperty(ref _activeTab, (ChartTab)value);
			}
		}

		internal ChartTabCollection()
		{
			_isVisible = true;
		}

		internal void Add(IChartTab tab)
		{
			System.Diagnostics.Contracts.Contract.Requires(tab != null);
			System.Diagnostics.Contracts.Contract.Requires(!Contains(tab));
			System.Diagnostics.Contracts.Contract.Ensures(Count == System.Diagnostics.Contracts.Contract.OldValue(Count) + 1);

			Items.Add(tab);
			// Count is 1 only when the list was empty before this add, so the first tab ever added
			// becomes active automatically.
			if (Count == 1)
				Active = tab;
		}

		internal void Remove(ChartTab tab)
		{
			var index = IndexOf(tab);
			if (index != -1)
			{
				// If the tab is active, activate some other tab
				if (tab == Active)
				{
					// Picks the previous neighbour, or the next one when the removed tab is first.
					// With tabs [A,B,C], removing A activates B and removing C activates B. With a
					// single tab, activeIndex 1 is not below Count 1, so Active becomes null.
					var activeIndex = index > 0 ? index - 1 : index + 1;
					Active = activeIndex < Items.Count ? Items[activeIndex] : null;
				}

				// Removal happens after the new active tab is chosen, so activeIndex still refers
				// to positions in the unchanged list.
				Items.RemoveAt(index);
			}
		}

		internal void Move(ChartTab tab, int newIndex)
		{
			System.Diagnostics.Contracts.Contract.Requires(tab != null);
			System.Diagnostics.Contracts.Contract.Requires(Contains(tab));
			System.Diagnostics.Contracts.Contract.Requires(newIndex >= 0 && newIndex < Count);

			var index = IndexOf(tab);
			// Moving a tab onto its own position is skipped.
			if (index != newIndex)
				Items.Move(index, newIndex);
		}

		internal void Reset(IEnumerable<ChartTab> tabs)
		{
			System.Diagnostics.Contracts.Contract.Requires(tabs != null);
			System.Diagnostics.Contracts.Contract.Requires(System.Diagnostics.Contracts.Contract.ForAll(tabs, t => t != null));

			// Replaces the contents wholesale; _activeTab is left unchanged here.
			Items.Reset(tabs);
		}

		#region IChartTabCollection

		/// <summary>
		/// Gets the number of tabs.
		/// </summary>
		/// <value>The count.</value>
		int IChartTabCollection.Count
		{
			get
			{
				var result = Count;
				System.Diagnostics.Contracts.Contract.Ensures(result >= 0);
				return result;
			}
		}

		/// <summary>
		/// Gets the <see cref="IChartTab"/> at the specified index.
		/// </summary>
		/// <value>The <see cref="IChartTab"/>.</value>
		/// <param name="index">The index.</param>
		/// <returns>The chart tab at the specified index.</returns>
		IChartTab IChartTabCollection.this[int index]
		{
			get
			{
				System.Diagnostics.Contracts.Contract.Requires(index >= 0 && index < ((IChartTabCollection)this).Count);

				var result = this[index];
				System.Diagnostics.Contracts.Contract.Ensures(result != null);
				return result;
			}
		}

		/// <summary>
		/// Gets whether this contains the specific tab.
		/// </summary>
		/// <param name="tab">The tab.</param>
		/// <returns>Whether the tab is found.</returns>
		bool IChartTabCollection.Contains(IChartTab tab)
		{
			return Contains(tab);
		}

		/// <summary>
		/// Gets the index of the specified tab.
		/// </summary>
		/// <param name="tab">The tab.</param>
		/// <returns>The zero-based index of the specified <see cref="IChartTab"/>, or -1 if not found.</returns>
		int IChartTabCollection.IndexOf(IChartTab tab)
		{
			var result = IndexOf(tab);
			System.Diagnostics.Contracts.Contract.Ensures(result == -1 || result >= 0);
			return result;
		}

		#endregion

		#region Private types

		private class Converter : JsonConverter
		{
			public override bool CanConvert(Type objectType)
			{
				return typeof(ChartTabCollection).IsAssignableFrom(objectType);
			}

			public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
			{
				var result = new ChartTabCollection();
				var jo = JObject.Load(reader);

				// Missing or non-array Items leaves an empty collection.
				var joItems = jo["Items"] as JArray;
				if (joItems != null)
				{
					// Items are converted with ToObject, not through the serializer passed to this
					// method.
					var tabs = joItems.ToObject<ChartTab[]>();
					result.Items.Reset(tabs);
				}

				var joActive = jo["Active"] as JValue;
				// A missing, non-integer or out-of-range Active value is ignored, and the fallback
				// below then applies.
				if (joActive != null && joActive.Type == JTokenType.Integer)
				{
					int activeIndex = (int)joActive;
					if (activeIndex >= 0 && activeIndex < result.Count)
						result._activeTab = (ChartTab)result[activeIndex];
				}

				var joIsVisible = jo["IsVisible"] as JValue;
				if (joIsVisible != null && joIsVisible.Type == JTokenType.Boolean)
					result._isVisible = (bool)joIsVisible;

				// If there are tabs but no active tab was specified, set the first tab as active
				if (result.Count > 0 && result._activeTab == null)
					result._activeTab = (ChartTab)result.First();

				return result;
			}

			public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
			{
				ChartTabCollection collection = (ChartTabCollection)value;
				writer.WriteStartObject();

				writer.WritePropertyName("Items");
				serializer.Serialize(writer, collection.Items);

				writer.WritePropertyName("Active");
				// The active tab is written as its position in Items, so loading restores the same
				// tab by index.
				serializer.Serialize(writer, collection.IndexOf(collection._activeTab));

				writer.WritePropertyName("IsVisible");
				serializer.Serialize(writer, collection.IsVisible);

				writer.WriteEndObject();
			}
		}

		#endregion
	}
}
