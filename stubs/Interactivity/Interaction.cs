// Stand-in for System.Windows.Interactivity (Expression Blend SDK), which no registry here serves:
// only the members this repository calls.
using System.Windows;

namespace System.Windows.Interactivity
{
    /// <summary>
    /// The attached Behaviors and Triggers collections. An element's collection is made on first access
    /// and attached to the element, so items added to it (in code or in XAML) attach at once.
    /// </summary>
    public static class Interaction
    {
        private static readonly DependencyProperty BehaviorsProperty =
            DependencyProperty.RegisterAttached("ShadowBehaviors", typeof(BehaviorCollection), typeof(Interaction),
                                                new FrameworkPropertyMetadata(null, _OnCollectionChanged));

        private static readonly DependencyProperty TriggersProperty =
            DependencyProperty.RegisterAttached("ShadowTriggers", typeof(TriggerCollection), typeof(Interaction),
                                                new FrameworkPropertyMetadata(null, _OnCollectionChanged));

        public static BehaviorCollection GetBehaviors(DependencyObject obj)
        {
            BehaviorCollection behaviors = (BehaviorCollection)obj.GetValue(BehaviorsProperty);
            if (behaviors == null)
            {
                behaviors = new BehaviorCollection();
                obj.SetValue(BehaviorsProperty, behaviors);
            }
            return behaviors;
        }

        public static TriggerCollection GetTriggers(DependencyObject obj)
        {
            TriggerCollection triggers = (TriggerCollection)obj.GetValue(TriggersProperty);
            if (triggers == null)
            {
                triggers = new TriggerCollection();
                obj.SetValue(TriggersProperty, triggers);
            }
            return triggers;
        }

        private static void _OnCollectionChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            IAttachedObject oldCollection = e.OldValue as IAttachedObject;
            if (oldCollection != null && oldCollection.AssociatedObject != null)
                oldCollection.Detach();
            IAttachedObject newCollection = e.NewValue as IAttachedObject;
            if (newCollection != null)
                newCollection.Attach(obj);
        }
    }
}
