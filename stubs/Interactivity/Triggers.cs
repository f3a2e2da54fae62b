// Stand-in for System.Windows.Interactivity (Expression Blend SDK), which no registry here serves:
// only the members this repository calls.
using System;
using System.Reflection;
using System.Windows;

namespace System.Windows.Interactivity
{
    /// <summary>An action that a trigger invokes.</summary>
    public abstract class TriggerAction : AttachedObjectBase
    {
        internal TriggerAction(Type associatedType)
            : base(associatedType)
        {
        }

        internal void CallInvoke(object parameter)
        {
            Invoke(parameter);
        }

        protected abstract void Invoke(object parameter);
    }

    /// <summary>An action that attaches only to elements of type <typeparamref name="T"/>.</summary>
    public abstract class TriggerAction<T> : TriggerAction where T : DependencyObject
    {
        protected TriggerAction()
            : base(typeof(T))
        {
        }

        protected new T AssociatedObject
        {
            get { return (T)base.AssociatedObject; }
        }
    }

    public sealed class TriggerActionCollection : AttachableCollection<TriggerAction>
    {
        protected override Freezable CreateInstanceCore()
        {
            return new TriggerActionCollection();
        }
    }

    /// <summary>A trigger: invokes its <see cref="Actions"/> on the element it is attached to.</summary>
    [System.Windows.Markup.ContentProperty("Actions")]
    public abstract class TriggerBase : AttachedObjectBase
    {
        private static readonly DependencyPropertyKey ActionsPropertyKey =
            DependencyProperty.RegisterReadOnly("Actions", typeof(TriggerActionCollection), typeof(TriggerBase), new PropertyMetadata(null));

        internal TriggerBase(Type associatedType)
            : base(associatedType)
        {
            // Held as a dependency property value so the actions share this trigger's inheritance context.
            SetValue(ActionsPropertyKey, new TriggerActionCollection());
        }

        public TriggerActionCollection Actions
        {
            get { return (TriggerActionCollection)GetValue(ActionsPropertyKey.DependencyProperty); }
        }

        protected void InvokeActions(object parameter)
        {
            foreach (TriggerAction action in Actions)
                action.CallInvoke(parameter);
        }

        protected override void OnAttached()
        {
            Actions.Attach(AssociatedObject);
            base.OnAttached();
        }

        protected override void OnDetaching()
        {
            Actions.Detach();
            base.OnDetaching();
        }
    }

    /// <summary>A trigger that attaches only to elements of type <typeparamref name="T"/>.</summary>
    public abstract class TriggerBase<T> : TriggerBase where T : DependencyObject
    {
        protected TriggerBase()
            : base(typeof(T))
        {
        }
    }

    /// <summary>Invokes its actions when the element raises the event named <see cref="EventName"/>.</summary>
    public class EventTrigger : TriggerBase<DependencyObject>
    {
        private Delegate _handler;
        private EventInfo _event;

        public string EventName { get; set; }

        protected override void OnAttached()
        {
            base.OnAttached();
            _event = AssociatedObject.GetType().GetEvent(EventName);
            if (_event == null)
                throw new ArgumentException("No event '" + EventName + "' on " + AssociatedObject.GetType().Name + ".");
            MethodInfo onEvent = typeof(EventTrigger).GetMethod(nameof(_OnEvent), BindingFlags.NonPublic | BindingFlags.Instance);
            _handler = Delegate.CreateDelegate(_event.EventHandlerType, this, onEvent);
            _event.AddEventHandler(AssociatedObject, _handler);
        }

        protected override void OnDetaching()
        {
            if (_handler != null)
                _event.RemoveEventHandler(AssociatedObject, _handler);
            _handler = null;
            base.OnDetaching();
        }

        private void _OnEvent(object sender, EventArgs e)
        {
            InvokeActions(e);
        }
    }

    public sealed class TriggerCollection : AttachableCollection<TriggerBase>
    {
        protected override Freezable CreateInstanceCore()
        {
            return new TriggerCollection();
        }
    }
}
