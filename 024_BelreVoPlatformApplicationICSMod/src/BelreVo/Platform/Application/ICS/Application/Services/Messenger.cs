using System;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.Threading.Tasks;
using GalaSoft.MvvmLight.Messaging;
using BelreVo.Platform.Application.ICS.Model;

namespace BelreVo.Platform.Application.ICS.Application.Services
{
    /// <summary>
    /// Implement messaging within the application.
    /// </summary>
    [Export(typeof(IMessenger))]
    public class Messenger : IMessenger
    {
        /// <summary>
        /// The underlying MVVM Light messenger is owned by this instance rather than shared through
        /// its static default, so only code holding this export sees these registrations.
        /// </summary>
        private readonly GalaSoft.MvvmLight.Messaging.Messenger _messenger;
        /// <summary>
        /// Supplies the UI-thread check used when registering and the UI scheduling used when
        /// sending.
        /// </summary>
        private readonly ICoordinator _coordinator;

        #region Class Members

        /// <summary>
        /// Initializes an instance of the Messenger class.
        /// </summary>
        [ImportingConstructor]
        public Messenger(ICoordinator coordinator)
        {
            // A null coordinator is rejected here because every Register and Send call
            // dereferences it.
            Contract.Requires(coordinator != null);
            _messenger = new GalaSoft.MvvmLight.Messaging.Messenger();
            _coordinator = coordinator;
        }

        #endregion
        
        #region Registration Members

        /// <summary>
        /// Register a recipient for a type of message TMessage.
        /// </summary>
        public void Register<TMessage>(object recipient, bool receiveDerivedMessagesToo, Action<TMessage> action, bool keepTargetAlive = false)
        {
            // Registration must happen on the UI thread; the coordinator checks this before the
            // recipient is added.
            _coordinator.VerifyUIAccess();
            _messenger.Register(recipient, receiveDerivedMessagesToo, action, keepTargetAlive);
        }

        /// <summary>
        /// Register a recipient for a type of message TMessage.
        /// </summary>
        public void Register<TMessage>(object recipient, object token, bool receiveDerivedMessagesToo, Action<TMessage> action, bool keepTargetAlive = false)
        {
            // Same UI-thread rule as the other Register overloads.
            _coordinator.VerifyUIAccess();
            _messenger.Register(recipient, token, receiveDerivedMessagesToo, action, keepTargetAlive);
        }

        /// <summary>
        /// Register a recipient for a type of message TMessage and a matching token.
        /// </summary>
        public void Register<TMessage>(object recipient, object token, Action<TMessage> action, bool keepTargetAlive = false)
        {
            // Same UI-thread rule as the other Register overloads.
            _coordinator.VerifyUIAccess();
            _messenger.Register(recipient, token, action, keepTargetAlive);
        }

        /// <summary>
        /// Register a recipient for a type of message TMessage.
        /// </summary>
        public void Register<TMessage>(object recipient, Action<TMessage> action, bool keepTargetAlive = false)
        {
            // Same UI-thread rule as the other Register overloads.
            _coordinator.VerifyUIAccess();
            _messenger.Register(recipient, action, keepTargetAlive);
        }

        #endregion

        #region Sending Members

        /// <summary>
        /// Send a message to all recipients of a type of message.
        /// </summary>
        public void Send<TMessage>(TMessage message, object token)
        {
            //  NOTE - keeping the same behavior as before, `_messenger.Send` was executed on UI thread.
            _coordinator.ScheduleOnUI(() => _messenger.Send(message, token), TaskCreationOptions.None);
        }

        /// <summary>
        /// Send a message to all recipients of a type of message originated from a TTarget.
        /// </summary>
        public void Send<TMessage, TTarget>(TMessage message)
        {
            //  NOTE - keeping the same behavior as before, `_messenger.Send` was executed on UI thread.
            _coordinator.ScheduleOnUI(() => _messenger.Send<TMessage, TTarget>(message), TaskCreationOptions.None);
        }

        /// <summary>
        /// Send a message to all recipients of a type of message.
        /// </summary>
        public void Send<TMessage>(TMessage message)
        {
            //  NOTE - keeping the same behavior as before, `_messenger.Send` was executed on UI thread.
            _coordinator.ScheduleOnUI(() => _messenger.Send(message), TaskCreationOptions.None);
        }

        #endregion
        
        /// <summary>
        /// Unregister for a recipient. All collections of registered actions for this recipient (already registered via calls to Register&lt;TMessage&gt;(Object, bool, Action&lt;TMessage&gt;) or Register&lt;TMessage&gt;(Object, object, bool, Action&lt;TMessage&gt;)) will be removed.
        /// </summary>
        public void Unregister<TMessage>(object recipient, object token, Action<TMessage> action)
        {
            // Unregistering has no UI-thread check, so it may be called from any thread, unlike
            // Register.
            _messenger.Unregister(recipient, token, action);
        }

        /// <summary>
        /// <para>Unregister for a recipient. All collections of registered actions for this recipient (already registered via calls to Register&lt;TMessage&gt;(Object, Action&lt;TMessage&gt;) or Register&lt;TMessage&gt;(Object, object, Action&lt;TMessage&gt;)) will be removed.</para>
        /// <para></para>
        /// <para>If a message is sent after the recipient has been unregistered for the message/token, it will default to the receiveDerivedMessagesToo parameter value of false.</para>
        /// </summary>
        public void Unregister<TMessage>(object recipient, Action<TMessage> action)
        {
            _messenger.Unregister(recipient, action);
        }

        /// <summary>
        /// Unregister for a recipient. All collections of registered actions for this recipient (already registered via calls to Register&lt;TMessage&gt;(Object, bool, Action&lt;TMessage&gt;) or Register&lt;TMessage&gt;(Object, Action&lt;TMessage&gt;) will be removed.
        /// </summary>
        /// <example>
        /// <code><![CDATA[
        /// Unregister<StatusMessage>(this, this);
        /// ]]></code>
        /// </example>
        public void Unregister<TMessage>(object recipient, object token)
        {
            // Removes only the TMessage registrations of this recipient that used this token.
            _messenger.Unregister<TMessage>(recipient, token);
        }

        /// <summary>
        /// Unregister for a recipient. All collections of registered actions for this recipient (already registered via calls to Register&lt;TMessage&gt;(Object, bool, Action&lt;TMessage&gt;) or Register&lt;TMessage&gt;(Object, Action&lt;TMessage&gt;) or Register&lt;TMessage&gt;(Object, object, Action&lt;TMessage&gt;)) will be removed.
        /// </summary>
        /// <example>
        /// <code><![CDATA[
        /// Unregister<StatusMessage>(this);
        /// ]]></code>
        /// </example>
        public void Unregister<TMessage>(object recipient)
        {
            // Removes every TMessage registration of this recipient, whatever token it used.
            _messenger.Unregister<TMessage>(recipient);
        }

        /// <summary>
        /// Unregister for a recipient. All collections of registered actions for this recipient will be removed.
        /// </summary>
        public void Unregister(object recipient)
        {
            // Removes all registrations of this recipient for every message type.
            _messenger.Unregister(recipient);
        }
    }
}
