// Stand-in for System.Windows.Interactivity (Expression Blend SDK), which no registry here serves:
// only the members this repository calls.
using System;
using System.Windows;

namespace System.Windows.Interactivity
{
    /// <summary>A behavior: code that runs when it is attached to an element and when it is detached.</summary>
    public abstract class Behavior : AttachedObjectBase
    {
        internal Behavior(Type associatedType)
            : base(associatedType)
        {
        }
    }

    /// <summary>A behavior that attaches only to elements of type <typeparamref name="T"/>.</summary>
    public abstract class Behavior<T> : Behavior where T : DependencyObject
    {
        protected Behavior()
            : base(typeof(T))
        {
        }

        protected new T AssociatedObject
        {
            get { return (T)base.AssociatedObject; }
        }
    }

    public sealed class BehaviorCollection : AttachableCollection<Behavior>
    {
        protected override Freezable CreateInstanceCore()
        {
            return new BehaviorCollection();
        }
    }
}
