namespace BelreVo.TaskPane.Lib
{
  using System;
  using System.Collections.Generic;
  using System.Linq;
  using System.Reflection;
  using BelreVo.Interop.Browser;
  using BelreVo.Platform.Browser.JavascriptRegistration;

  /// <summary>
  /// Will allow specific methods in a class that extends FuncitonNotary and EventNotary to register
  /// </summary>
  public abstract class HtmlReportJavaScriptExtension : FunctionNotary, EventNotary
  {
    /// <summary>
    /// Flag values so one method can be registered in both registries at once; a mapping value of 3
    /// means standard and promise together.
    /// </summary>
    [Flags]
    private enum RegistryType
    {
      InStandardRegistry = 1,
      InPromiseRegistry = 2
    }

    /// <summary>
    /// Stays null until the setter is called; firing an event while it is null does nothing.
    /// </summary>
    private JSEventCallbackRegistry _eventCallbackRegistry;

    /// <summary>
    /// Tracks what events have been registered for firing, for what registry type
    /// </summary>
    private readonly IDictionary<string, int> _methodsInRegistryMapping;

    /// <summary>
    /// Most important function of this class, the C# code returns a dictionary
    /// which is able to invoke a method in C# using a combination of a standard registry namespace,
    /// predefined subnamespaces, and method name. This can be extended to use the PromiseRegistry
    /// namespace as well, which is an invoke-able method that works via callbacks.
    /// </summary>
    /// <example>
    /// For the following sample:
    ///
    ///   $scope.Namespace = "MyApp"
    ///
    ///   $scope.Functions[""] = []
    ///
    ///   $scope.Functions[""].Add ["Register", Function(element, linkTo)]
    ///     TPLogger.Debug("Functions.Register executing")
    ///   End Function
    ///
    ///   $scope.Functions["MyAdapter"] = []
    ///
    ///   $scope.Functions["MyAdapter"].Add ["Select", Function(element)]
    ///     TPLogger.Debug("Functions.MyAdapter executing")
    ///   End Function
    ///
    ///   $scope.Functions["MyAdapter"].Add ["NumBetween", Function(firstNum, secondNum)]
    ///     TPLogger.Debug("Functions.MyAdapter NumBetween executing")
    ///     Return 1 + firstNum + secondNum
    ///   End Function
    ///
    /// then, upon being notified its page is loaded, the class would attempt the following
    /// invokeable javascript methods registered in the registry:
    ///
    /// Without promises (standard javascript callback method)
    /// ------------------------------------------------------
    ///   MyApp.Items.Register(...)
    ///
    ///   MyApp.Items.MyAdapter.Select(...)
    ///
    ///   val = MyApp.Items.MyAdapter.NumBetween(2, 9)
    ///   console.log(val)
    ///
    ///   //  output:
    ///   //
    ///   //  Functions.Register executing
    ///   //
    ///   //  Functions.MyAdapter executing
    ///   //
    ///   //  12
    ///
    /// With promises (promise javascript callback method)
    /// ------------------------------------------------------
    ///   MyApp.ItemsP.Register(...)
    ///
    ///   MyApp.ItemsP.MyAdapter.Select(...)
    ///
    ///   promise = MyApp.ItemsP.MyAdapter.NumBetween(2, 9)
    ///
    ///   promise.then (val) ->
    ///     console.log(val)
    ///
    ///   promise.fail (ex) ->
    ///     console.log('Error: ' + ex)
    ///
    ///   //  output:
    ///   //
    ///   //  Functions.Register executing
    ///   //
    ///   //  Functions.MyAdapter executing
    ///   //
    ///   //  12
    ///   //
    ///   //
    /// </example>
    private IDictionary<string, IDictionary<string, JSAPIFunction>> _functions;

    /// <summary>
    /// Allows derived class to specify namespace for standard Registry invoke method
    /// </summary>
    /// <example>
    /// MyApp
    /// </example>
    public abstract string Namespace {get;}

    /// <summary>
    /// Allows derived class to specify namespace for promise Registry invoke method
    /// </summary>
    /// <example>
    /// MyApp
    /// </example>
    public abstract string PromiseNamespace {get;}

    /// <summary>
    /// Allows derived class to track state that the Taskpane is in
    /// </summary>
    /// <example>
    ///  if val is "Results" maybe the taskpane sets itself to display the results partial,
    ///  if val is "Reports" maybe the taskpane sets itself to display a reports partial,
    ///  etc, so relaying the states is a filler for whatever specific behavior is desirable
    /// </example>
    public abstract string CurrentStateName { set; }

    /// <summary>
    /// Allows derived class to know when the page has finished loading (doesn't mean the javascript
    /// angular application is running)
    /// </summary>
    public abstract void PageLoadEnded(int status);

    /// <summary>
    /// Functionality to allow fire events to authorized javascript functions that have registered
    /// to be notified
    /// </summary>
    public JSEventCallbackRegistry EventCallbackRegistry
    {
      // Write-only; the registry is only read back inside TryFireEvent.
      set
      {
        this._eventCallbackRegistry = value;
      }
    }

    /// <summary>
    /// Functions property, since not all classes that extend this might care to define custom
    /// functions, the default here is to use CSharp Reflection API to find decorated methods that
    /// have been decorated (ie [HtmlReportJavaScriptFunction(ScriptName:="Register")] to overwrite the method
    /// name with custom one in the javascript call, or [HtmlReportJavaScriptFunction] to just use
    /// the method name) Allowing the javascript methods to developed like:
    ///
    /// With promises (so non-blocking when complex/process-heavy activities added)
    /// ----------------------------------------------------------------------------------
    ///  $scope.Functions[""] = []
    ///
    ///  $scope.Functions[""].Add ["Register", Function(element, linkTo)]
    ///    TPLogger.Debug("Functions.Register executing")
    ///  End Function
    ///
    ///  $scope.Functions["MyAdapter"] = []
    ///
    ///  $scope.Functions["MyAdapter"].Add ["Select", Function(element)]
    ///    TPLogger.Debug("Functions.MyAdapter executing")
    ///  End Function
    ///
    ///  $scope.Functions["MyAdapter"].Add ["NumBetween", Function(firstNum, secondNum)]
    ///    TPLogger.Debug("Functions.MyAdapter NumBetween executing")
    ///    Return 1 + firstNum + secondNum
    ///  End Function
    ///
    ///
    /// which would be then hit via the following javascript statements:
    ///
    ///  promise = MyApp.ItemsP.Register(...)
    ///  promise = MyApp.ItemsP.MyAdapter.Select(...)
    ///
    ///  promise = MyApp.ItemsP.MyAdapter.NumBetween(2,9)
    ///  promise.then (val) ->
    ///    console.log(val)
    ///  promise.fail (ex) ->
    ///    console.log('Err:' + ex)
    ///
    /// </summary>
    protected IDictionary<string, IDictionary<string, JSAPIFunction>> Functions
    {
      get
      {
        // Built once and cached, so methods added to the type later are not picked up, and both
        // registration passes share the same delegates.
        if (this._functions != null)
        {
          return _functions;
        }

        this._functions = new Dictionary<string, IDictionary<string, JSAPIFunction>>();

        // DeclaredOnly limits the scan to public instance methods declared on the concrete type,
        // so tagged methods on an intermediate base class are not exposed.
        foreach (MethodInfo methodInfo in this.GetType().GetMethods(BindingFlags.Instance | BindingFlags.DeclaredOnly | BindingFlags.Public))
        {
          string nameSpace;
          string name;

          this.FetchFunctionIdentity(methodInfo, out nameSpace, out name);

          // A null name means the method carries no function attribute.
          if (name is null)
          {
            continue;
          }

          if (!_functions.ContainsKey(nameSpace))
          {
            this._functions.Add(nameSpace, new Dictionary<string, JSAPIFunction>());
          }

          IDictionary<string, JSAPIFunction> subnamespace = this._functions[nameSpace];
          // CreateDelegate throws if the method signature does not match JSAPIFunction, so every
          // tagged method must fit that delegate shape.
          JSAPIFunction jsFunction = Delegate.CreateDelegate(typeof(JSAPIFunction), this, methodInfo) as JSAPIFunction;

          // Two methods with the same script name in one subnamespace make Add throw the first
          // time Functions is read.
          subnamespace.Add(name, jsFunction);
        }

        return this._functions;
      }
    }

    private string BuildFullyQualifiedNameSpace(string nameSpace, string subNameSpace)
    {
      // An empty subnamespace adds no dot, so ("MyApp", "") gives "MyApp" and ("MyApp",
      // "MyAdapter") gives "MyApp.MyAdapter".
      return String.Concat(nameSpace, subNameSpace.Length == 0? "": ".", subNameSpace);
    }

    private string FetchJavaScriptNameSpace(RegistryType registryType)
    {
      string jSNameSpace = null;
      // Exact equality, so a combined flag value matches neither branch and falls through to the
      // exception below.
      if (registryType == RegistryType.InStandardRegistry)
      {
        jSNameSpace = this.Namespace;
      }
      else if (registryType == RegistryType.InPromiseRegistry)
      {
        jSNameSpace = this.PromiseNamespace;
      }

      // A derived class must return a non-blank namespace for each registry type it registers
      // with, or registration throws.
      if (string.IsNullOrWhiteSpace(jSNameSpace))
      {
        throw new ArgumentException("NameSpace not defined given registry type: " + registryType.ToString());
      }

      return jSNameSpace;
    }

    private void FetchEventIdentity(MethodBase methodBase, out string nameSpace, out string name)
    {
      nameSpace = null;
      name = null;

      Attribute[] attributes = Attribute.GetCustomAttributes(methodBase);
      HtmlReportJavaScriptEventAttribute jsAttribute = null;

      if (attributes.Length == 0)
        return;

      // Only the first matching attribute counts; any others on the same method are ignored.
      foreach (Attribute attribute in attributes)
      {
        jsAttribute = attribute as HtmlReportJavaScriptEventAttribute;
        if (!(jsAttribute is null))
        {
          break;
        }
      }

      if (jsAttribute is null)
        return;

      // A blank subnamespace becomes "" so that it lines up with the root entry, and a blank
      // script name falls back to the C# method name.
      nameSpace = !string.IsNullOrWhiteSpace(jsAttribute.SubNameSpace) ? jsAttribute.SubNameSpace: "";
      name = !string.IsNullOrWhiteSpace(jsAttribute.ScriptName) ? jsAttribute.ScriptName: methodBase.Name;
    }

    private void FetchFunctionIdentity(MethodBase methodBase, out string nameSpace, out string name)
    {
      nameSpace = null;
      name = null;

      Attribute[] attributes = Attribute.GetCustomAttributes(methodBase);
      HtmlReportJavaScriptFunctionAttribute jsAttribute = null;

      if (attributes.Length == 0)
        return;

      foreach (Attribute attribute in attributes)
      {
        jsAttribute = attribute as HtmlReportJavaScriptFunctionAttribute;
        if (!(jsAttribute is null))
        {
          break;
        }
      }

      if (jsAttribute is null)
        return;

      // Same defaulting rules as FetchEventIdentity, so function and event identities are built
      // the same way.
      nameSpace = !string.IsNullOrWhiteSpace(jsAttribute.SubNameSpace) ? jsAttribute.SubNameSpace: "";
      name = !string.IsNullOrWhiteSpace(jsAttribute.ScriptName) ? jsAttribute.ScriptName: methodBase.Name;
    }

    private void RegisterEvents(EventRegistry registry, HtmlReportJavaScriptExtension.RegistryType registryType)
    {
      string nameSpace = this.FetchJavaScriptNameSpace(registryType);

      // register all the exposed events
      foreach (MethodInfo eventMethod in this.GetType().GetMethods(BindingFlags.Instance | BindingFlags.DeclaredOnly | BindingFlags.Public))
      {
        string subNameSpace;
        string name;

        this.FetchEventIdentity(eventMethod, out subNameSpace, out name);

        if (name is null)
        {
          continue;
        }

        string jSNameSpace = this.BuildFullyQualifiedNameSpace(nameSpace, subNameSpace);
        registry.RegisterEvent(name, jSNameSpace);

        // The key leaves out the top namespace so the same entry serves both registries; a root
        // event "Changed" is stored as ".Changed".
        string key = subNameSpace + "." + name;
        int registryFlags = 0;
        if (_methodsInRegistryMapping.ContainsKey(key))
          registryFlags = _methodsInRegistryMapping[key];
        // OR-ing in the flag keeps an earlier registration, so registering standard and then
        // promise events leaves the value 3.
        registryFlags |= (int)registryType;
        _methodsInRegistryMapping[key] = registryFlags;
      }
    }

    private void RegisterFunctions(FunctionRegistry registry, HtmlReportJavaScriptExtension.RegistryType registryType)
    {
      string nameSpace = this.FetchJavaScriptNameSpace(registryType);

      // register all the exposed functions
      foreach (string subNameSpace in this.Functions.Keys)
      {
        //  can only be null if the first entry in the Functions FetchJavaScriptNameSpace has a null Key
        string registeredSubNamespace = string.IsNullOrWhiteSpace(subNameSpace)? "": subNameSpace;
        string jSNameSpace = this.BuildFullyQualifiedNameSpace(nameSpace, registeredSubNamespace);
        // Looks up by the normalized key; a whitespace-only key would not be found here, since
        // Functions stores "" only for blank attribute values.
        IDictionary<string, JSAPIFunction> subnames = this.Functions[registeredSubNamespace];

        foreach (string subName in subnames.Keys)
        {
          registry.RegisterFunction(subName, jSNameSpace, subnames[subName]);
        }
      }
    }

    protected HtmlReportJavaScriptExtension()
    {
      _methodsInRegistryMapping = new Dictionary<string, int>();
      _eventCallbackRegistry = null;
    }

    private void TryFireEvent(String nameSpace, String subNameSpace, String eventName, object[] parameters)
    {
      String fullNameSpace = this.BuildFullyQualifiedNameSpace(nameSpace, subNameSpace);
      // The full namespace has to match the one used in RegisterEvents, or Get finds nothing and
      // the event is silently dropped.
      if (_eventCallbackRegistry is null)
        return;
      IJavaScriptFunction func = _eventCallbackRegistry.Get(eventName, fullNameSpace);
      if (func is null)
        return;
      try
      {
        TPLogger.Debug($"Fire JS Event '{subNameSpace}.{eventName}'");
        // Any exception thrown while starting the call is logged and swallowed, so firing never
        // throws to the caller.
        func.AsyncExecute(parameters);
      }
      catch (Exception ex)
      {
        TPLogger.Error("Exception while executing IJavaScriptFunction function.", ex);
      }
    }

    public void FireEvent(String subNameSpace, String eventHandlerName, object[] parameters)
    {
      String key = subNameSpace + "." + eventHandlerName;
      // Firing before RegisterEvents has run is logged and ignored, not treated as an error.
      if (!_methodsInRegistryMapping.ContainsKey(key))
      {
        TPLogger.Info($"Attempted to fire '{key}', but not yet registered");
        return;
      }
      int registryFlags = _methodsInRegistryMapping[key];

      // When both flags are set, the event is fired in both the standard and the promise registry.
      if ((registryFlags & (int)RegistryType.InStandardRegistry) != 0)
      {
        String nameSpace = this.FetchJavaScriptNameSpace(RegistryType.InStandardRegistry);
        TryFireEvent(nameSpace, subNameSpace, eventHandlerName, parameters);
      }
      if ((registryFlags & (int)RegistryType.InPromiseRegistry) != 0)
      {
        String nameSpace = this.FetchJavaScriptNameSpace(RegistryType.InPromiseRegistry);
        TryFireEvent(nameSpace, subNameSpace, eventHandlerName, parameters);
      }
    }

    /// <summary>
    /// The method passed in must carry the event attribute; otherwise this throws, though only once
    /// a callback registry has been set.
    /// </summary>
    public void FireEvent(MethodBase methodInfo, params object[] parameters)
    {
      // if there is no registered event callback registry, abort
      if (this._eventCallbackRegistry is null)
      {
        return;
      }

      string subNameSpace;
      string name;

      this.FetchEventIdentity(methodInfo, out subNameSpace, out name);

      if (string.IsNullOrEmpty(name))
      {
        throw new ArgumentException("Attempt to fire unknown event");
      }

      this.FireEvent(subNameSpace, name, parameters);
    }

    public void RegisterFunctionsWithRegistry(FunctionRegistry registry)
    {
      RegisterFunctions(registry, RegistryType.InStandardRegistry);
    }

    public void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry)
    {
      RegisterFunctions(registry, RegistryType.InPromiseRegistry);
    }

    public void RegisterEventsWithRegistry(EventRegistry registry)
    {
      RegisterEvents(registry, RegistryType.InStandardRegistry);
    }

    public void RegisterPromiseEventsWithRegistry(EventRegistry registry)
    {
      RegisterEvents(registry, RegistryType.InPromiseRegistry);
    }
  }
}
