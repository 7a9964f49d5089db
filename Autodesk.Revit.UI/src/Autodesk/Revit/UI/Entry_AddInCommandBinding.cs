/*
 * Exposes three command events for one command id and forwards every subscription and
 * unsubscription to the owning UI application's register and unregister calls, each tagged with
 * its matching event kind. The binding keeps no handler list of its own. Removing a handler must
 * therefore pass the same delegate and event kind that was registered for it.
 */
#nullable enable
using System;
using Autodesk.Revit.UI.Events;

namespace Autodesk.Revit.UI
{
  public class AddInCommandBinding
  {
    private RevitCommandId m_revitCommandId;
    private UIApplication m_uiApplication;

    public RevitCommandId RevitCommandId => this.m_revitCommandId;

    /// <summary>
    /// The three event accessors differ only in the CommandEventType they pass. BeforeExecuted,
    /// Executed and CanExecute all go to the same pair of calls.
    /// </summary>
    public event EventHandler<BeforeExecutedEventArgs> BeforeExecuted
    {
      add
      {
        this.m_uiApplication.registerCommandEvent(this.RevitCommandId, UIApplication.CommandEventType.BeforeExecuted, value);
        // Keeps this binding reachable until the registration call has returned, so it cannot be
        // collected while that call is still using its fields.
        GC.KeepAlive((object) this);
      }
      remove
      {
        this.m_uiApplication.unRegisterCommandEvent(this.RevitCommandId, UIApplication.CommandEventType.BeforeExecuted, value);
        GC.KeepAlive((object) this);
      }
    }

    public event EventHandler<ExecutedEventArgs> Executed
    {
      add
      {
        this.m_uiApplication.registerCommandEvent(this.RevitCommandId, UIApplication.CommandEventType.Executed, value);
        GC.KeepAlive((object) this);
      }
      remove
      {
        this.m_uiApplication.unRegisterCommandEvent(this.RevitCommandId, UIApplication.CommandEventType.Executed, value);
        GC.KeepAlive((object) this);
      }
    }

    public event EventHandler<CanExecuteEventArgs> CanExecute
    {
      add
      {
        this.m_uiApplication.registerCommandEvent(this.RevitCommandId, UIApplication.CommandEventType.CanExecute, value);
        GC.KeepAlive((object) this);
      }
      remove
      {
        this.m_uiApplication.unRegisterCommandEvent(this.RevitCommandId, UIApplication.CommandEventType.CanExecute, value);
        GC.KeepAlive((object) this);
      }
    }
  }

  internal class RevitManagedAppStartupAgency
  {
  }
}
