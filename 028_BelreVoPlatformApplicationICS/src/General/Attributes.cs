namespace BelreVo.Platform.Application.ICS.General {
  using ICS.Core;

  using System;
  using System.Diagnostics.Contracts;

  /// <summary>
  /// Provides a class annotation that marks an enumeration value as unavailable in the current application configuration.
  /// </summary>
  [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]
  public sealed class FeatureUnavailableAttribute : Attribute {
  }

  /// <summary>
  /// Provides a class annotation that indicates that the given item may or may not be accessible to every state of the application
  /// (e.g., premium access).
  /// </summary>
  [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]
  public sealed class Optional : Attribute {
  }

  /// <summary>
  /// Provides a class annotation a way to include an abbreviation for a particular Enum value.
  /// </summary>
  [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]
  public sealed class AbbreviationAttribute : Attribute {
    /// <summary>
    /// Creates a new abbreviation attribute.
    /// </summary>
    /// <param name="abbrev">The string abbreviation</param>
    public AbbreviationAttribute(string abbrev) {
      // Stored unchecked; a null abbreviation breaks the non-null postcondition in ToString.
      this.Abbreviation = abbrev;
    }

    /// <summary>
    /// Gets the abbreviation for the given enumeration value.
    /// </summary>
    public string Abbreviation { get; private set; }

    /// <summary>
    /// Returns a string representation of the Abbreviation.
    /// </summary>
    /// <returns>The string representing this Abbreviation, or null if no Name has been set</returns>
    /// <seealso cref="Abbreviation"/>
    public override string ToString() {
      string retVal = this.Abbreviation;

      // Under Code Contracts, Ensures checks the value at return time; a null Abbreviation
      // violates it even though the summary allows null.
      Contract.Ensures(retVal != null);

      return retVal;
    }
  }

  /// <summary>
  /// Provides a class annotation a way to include a name for a particular Enum value.
  /// </summary>
  [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]
  public sealed class XMLNameAttribute : Attribute {
    /// <summary>
    /// Creates a new XMLNameAttribute
    /// </summary>
    /// <param name="name">String identifier for the given enumeration value</param>
    public XMLNameAttribute(string name) {
      // A null name is accepted here, but it fails the non-null postcondition in ToString.
      this.Name = name;
    }

    /// <summary>
    /// Gets the name for the given enumeration value.
    /// </summary>
    public string Name { get; private set; }

    /// <summary>
    /// Returns a string representation of the name.
    /// </summary>
    /// <returns>The string representing this name, or null if no name has been set</returns>
    /// <seealso cref="Name"/>
    public override string ToString() {
      string retVal = this.Name;

      // Declared as a postcondition; this contradicts the documented null return if Name was never
      // set.
      Contract.Ensures(retVal != null);

      return retVal;
    }
  }

  /// <summary>
  /// Attribute that defines whether a given Enum should be a part of an HtmlFileDialog
  /// </summary>
  [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]
  public sealed class HtmlFileDialogFileSignature : Attribute {
    /// <summary>
    /// Creates an attribute that declares a file extension that will be used for filtering
    /// in an HtmlFileDialog
    /// </summary>
    /// <param name="fileExtension">The relevant file extension</param>
    public HtmlFileDialogFileSignature(String fileExtension) {
      // Only null is rejected; an empty extension passes.
      Contract.Requires(fileExtension != null);
      this.FileExtension = fileExtension;
    }

    /// <summary>
    /// Gets the file extension for this signature
    /// </summary>
    public String FileExtension { get; }

    /// <summary>
    /// A string representation of the file extension
    /// </summary>
    /// <returns>The string file extension</returns>
    public override string ToString() {
      String retVal = this.FileExtension;

      // The constructor precondition guarantees that this postcondition holds.
      Contract.Ensures(retVal != null);

      return retVal;
    }
  }

  /// <summary>
  /// Provides a class annotation a way to include a Description for a particular Enum value.
  /// </summary>
  [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]
  public sealed class DisplayDescriptionAttribute : Attribute {
    /// <summary>
    /// Creates a new DisplayDescriptionAttribute, which can serve as a map from enumeration values to
    /// string resources.
    /// </summary>
    /// <param name="description">String identifier for the given enumeration value</param>
    /// <param name="resourceType">Type of the localized resource containing string representations for the key <paramref name="description"/></param>
    public DisplayDescriptionAttribute(string description, Type resourceType) {
      // Neither argument is checked; ResourceType may be null.
      this.Description = description;
      this.ResourceType = resourceType;
    }

    /// <summary>
    /// Gets the Description for the given enumeration value.
    /// </summary>
    public string Description { get; private set; }

    /// <summary>
    /// Gets the type of the localized resource containing string representations for the key <see cref="Description"/>
    /// </summary>
    public Type ResourceType { get; private set; }

    /// <summary>
    /// Returns a string representation of the Description.
    /// </summary>
    /// <returns>The string representing this Description, or null if no Description has been set</returns>
    /// <seealso cref="Description"/>
    public override string ToString() {
      string retVal = this.Description;

      // A null Description fails this postcondition.
      Contract.Ensures(retVal != null);

      return retVal;
    }
  }

  /// <summary>
  /// Provides a class annotation that stores the name of the properties on a generic model
  /// which are manipulated by the annotated attribute.
  /// </summary>
  [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]
  public sealed class ModelPropertyAttribute : Attribute {
    /// <summary>
    /// Creates a new Model Property attribute.
    /// </summary>
    /// <param name="propertyName">The name of the property on the relevant model that
    /// the annotated enum value corresponds to</param>
    public ModelPropertyAttribute(String propertyName) {
      // Null is normalized to empty, so PropertyName is never null; GetPropertyName also returns
      // empty when the attribute is missing.
      this.PropertyName = propertyName ?? String.Empty;
    }

    /// <summary>
    /// Gets the name of the model property to which this attribute corresponds.
    /// </summary>
    public String PropertyName { get; private set; }
  }

  /// <summary>
  /// Provides a class annotation that stores a value to send to the FDS when
  /// encoded.
  /// </summary>
  [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]
  public sealed class FdsAttribute : Attribute {
    /// <summary>
    /// Creates a new FDS attribute.
    /// </summary>
    /// <param name="attribute">The value to send to the FDS</param>
    public FdsAttribute(String attribute) {
      // An empty value is allowed and used, as on CurrentIntradayDomestic.
      this.FdsAttributeName = attribute;
    }

    /// <summary>
    /// Gets the value to be serialized to the FDS when this attribute is used.
    /// </summary>
    public String FdsAttributeName { get; private set; }
  }

  /// <summary>
  /// Provides a class to mark certain property types as Fully Serializable
  /// </summary>
  public sealed class SerializableFieldAttribute : Attribute {
  }

  /// <summary>
  /// Provides a class annotation which attaches a description to an Enum value which 
  /// can be used to map between FQL and C# types.
  /// </summary>
  [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]
  public sealed class TypeAliasAttribute : Attribute {
    /// <summary>
    /// Creates a new type alias.
    /// </summary>
    /// <param name="description">The description for the type alias.</param>
    public TypeAliasAttribute(string description) {
      // This description is the key in the alias-to-enum cache, so it must be unique within an
      // enum type.
      this.Description = description;
    }

    /// <summary>
    /// Gets the type alias for the given enumeration value.
    /// </summary>
    public string Description { get; private set; }

    /// <summary>
    /// Returns a string representation of the Description.
    /// </summary>
    /// <returns>The string representing this Description, or null if no Description has been set</returns>
    /// <seealso cref="Description"/>
    public override string ToString() {
      string retVal = this.Description;

      // A null alias fails this postcondition.
      Contract.Ensures(retVal != null);

      return retVal;
    }
  }

  /// <summary>
  /// Provides a class annotation that maps an Enum value to its FQL code.
  /// </summary>
  [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]
  public sealed class FqlExpression : Attribute {
    /// <summary>
    /// Creates a new FQL expression attribute.
    /// </summary>
    /// <param name="fqlCode">The FQL code for the annotated value</param>
    public FqlExpression(string fqlCode) {
      // The FQL code is kept as given, with no checks.
      this.FQLCode = fqlCode;
    }

    /// <summary>
    /// Gets the FQL code for the given enumeration value.
    /// </summary>
    public string FQLCode { get; private set; }
  }

  /// <summary>
  /// Provides a class annotation that stores the <see cref="DateType"/> of an Enum value.
  /// </summary>
  public sealed class DateTypeAttribute : Attribute {
    /// <summary>
    /// Creates a new date type attribute.
    /// </summary>
    /// <param name="dateType">The date type for the annotated value</param>
    public DateTypeAttribute(DateType dateType) {
      // This attribute has no AttributeUsage, so the compiler defaults apply to it.
      this.Type = dateType;
    }

    /// <summary>
    /// Gets the date type for the given enumeration value.
    /// </summary>
    public DateType Type { get; private set; }
  }

  /// <summary>
  /// Provides a class annotation that stores the <see cref="Period"/> equivalent to an Enum value.
  /// </summary>
  public sealed class EquivalentPeriodAttribute : Attribute {
    /// <summary>
    /// Creates a new equivalent period attribute.
    /// </summary>
    /// <param name="period">The period equivalent to the annotated value</param>
    public EquivalentPeriodAttribute(Period period) {
      // Read by TryGetEquivalentPeriod; without this attribute the result is Period.Custom.
      this.EquivalentPeriod = period;
    }

    /// <summary>
    /// Gets the period equivalent to the given enumeration value.
    /// </summary>
    public Period EquivalentPeriod { get; private set; }
  }
}
