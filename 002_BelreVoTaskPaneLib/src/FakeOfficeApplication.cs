/*
 * Poses as an Office application that reports only the window handle and name it was given, with a
 * fixed version, and always declares itself invalid.
 */
namespace BelreVo.TaskPane.Lib
{
  using System;
  using BelreVo.Interop.CoiDirector;
  using BelreVo.Platform.ApplicationInterface;
  using BelreVo.Utilities.Office;

  public class FakeOfficeApplication: OfficeApplication
  {
    private IntPtr _hwnd;
    private readonly String _appName;
    private const String FakeVersion = "1.0";
    private const Int32 FakeVersionNumber = 1;

    internal FakeOfficeApplication(IntPtr hwnd, String appName): base(new Object())
    {
      this._appName = appName;
      this._hwnd = hwnd;
    }

    public override OfficeAppInfo GetOfficeAppInfo()
    {
      return new OfficeAppInfo(this._appName, FakeVersion, "");
    }

    public override Boolean AppIsValid()
    {
      return false;
    }

    protected override void DummyOpCheckBusy()
    {
    }

    public override IntPtr Hwnd => this._hwnd;
    public override Boolean IsSingleDocumentInterface => true;
    /// <summary>
    /// Full-screen state and saving are not supported, and both throw NotSupportedException when
    /// used.
    /// </summary>
    public override Boolean DisplayFullScreen => throw new NotSupportedException();
    public override void Save()
    {
      throw new NotSupportedException();
    }
  }
}
