using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.CompilerServices;

namespace BelreVo.Utilities.Atlas
{
  /// <summary>
  /// Base for view models. It raises property-change notifications and runs OnDispose at most once
  /// per successful dispose.
  /// </summary>
  public abstract class ViewModelBase : INotifyPropertyChanged, IDisposable
  {
    private bool _disposed;
    
    protected ViewModelBase()
    {
    }

    /// <summary>
    /// Returns the user-friendly name of this object. Child classes can set this property to a new
    /// value, or override it to determine the value on-demand.
    /// </summary>
    public virtual string DisplayName { get; protected set; }

    /// <summary>
    /// Checks whether this object has a public property with the specified name. Calls to this method
    /// are only compiled in a Debug build.
    /// </summary>
    [Conditional("DEBUG")]
    [DebuggerStepThrough]
    public void VerifyPropertyName(string propertyName)
    {
      // Verify that the property name matches a real,  
      // public, instance property on this object.
      if (TypeDescriptor.GetProperties(this)[propertyName] == null)
      {
        // The check only throws when a subclass turns ThrowOnInvalidPropertyName on. Otherwise an
        // unknown name passes.
        string msg = "Invalid property name: " + propertyName;

        if (ThrowOnInvalidPropertyName)
          throw new Exception(msg);
      }
    }

    /// <summary>
    /// Returns whether an exception is thrown
    /// when an invalid property name is passed to the VerifyPropertyName method.
    /// The default value is false, but subclasses used by unit tests might
    /// override this property's getter to return true.
    /// </summary>
    protected virtual bool ThrowOnInvalidPropertyName { get; private set; }

    #region INotifyPropertyChanged Members

    /// <summary>
    /// Raised when a property on this object has a new value.
    /// </summary>
    public event PropertyChangedEventHandler PropertyChanged;

    /// <summary>
    /// Raises this object's PropertyChanged event.
    /// </summary>
    /// <param name="propertyName">The property that has a new value.</param>
    protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
    {
      // Copying to a local keeps the last subscriber from detaching between the null check and the
      // call.
      var handler = PropertyChanged;
      if (handler != null)
      {
        var e = new PropertyChangedEventArgs(propertyName);
        handler(this, e);
      }
    }
    #endregion // INotifyPropertyChanged Members
    #region IDisposable Members

    public void Dispose()
    {
      try
      {
        if (_disposed)
          return;

        OnDispose();

        // The flag is set only after OnDispose returns, so a throwing OnDispose runs again on the
        // next Dispose call.
        _disposed = true;
      }
      catch (Exception ex)
      {
        var name = "";
        // An overridden DisplayName may itself throw. The log then carries an empty type name.
        try
        {
          name = String.Format("{0} ({1})", GetType().Name, DisplayName);
        }
        catch (Exception)
        {
          // ignored
        }

        Log.Error("Error disposing ViewModel of type " + name, ex);
      }
    }

    /// <summary>
    /// Override to release resources. Exceptions here are logged by Dispose, not rethrown.
    /// </summary>
    protected virtual void OnDispose()
    {
    }

    #endregion // IDisposable Members
  }
}
