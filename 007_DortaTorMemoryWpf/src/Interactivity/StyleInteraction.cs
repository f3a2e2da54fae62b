/*
 * Registers two attached properties, Behaviors and Triggers, whose values are plain lists of
 * behaviors and triggers. When either property gets a new value, its change callback copies the
 * list's items into the element's Interaction behaviors or triggers collection, which is what
 * actually attaches them. The list is only a carrier: items added to it after it is set are never
 * copied. The Get and Set methods are the standard attached-property accessors that markup uses to
 * read and assign the lists.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Interactivity;
using TriggerBase = System.Windows.Interactivity.TriggerBase;
using TriggerCollection = System.Windows.Interactivity.TriggerCollection;

namespace DortaTor.Memory.Wpf.Interactivity
{
    /// <summary>
    /// A non-generic subclass gives the Behaviors attached property a concrete list type that
    /// markup can create.
    /// </summary>
    class BehaviorList : List<Behavior> { }
    /// <summary>
    /// A concrete list type for the Triggers attached property, for the same reason as
    /// BehaviorList.
    /// </summary>
    class TriggerList : List<TriggerBase> { }

    static class StyleInteraction
    {
        #region DependencyProperties

        public static readonly DependencyProperty BehaviorsProperty;
        public static readonly DependencyProperty TriggersProperty;

        #endregion DependencyProperties

        static StyleInteraction()
        {
            // The default is null, so nothing is copied until a list is assigned and the change
            // callback runs.
            BehaviorsProperty = DependencyProperty.RegisterAttached("Behaviors",
                                                                    typeof(BehaviorList),
                                                                    typeof(StyleInteraction),
                                                                    new FrameworkPropertyMetadata(null, OnBehaviorsPropertyChanged));
            TriggersProperty = DependencyProperty.RegisterAttached("Triggers",
                                                                   typeof(TriggerList),
                                                                   typeof(StyleInteraction),
                                                                   new FrameworkPropertyMetadata(null, OnTriggersPropertyChanged));
        }

        public static BehaviorList GetBehaviors(DependencyObject obj)
        {
            return (BehaviorList)obj.GetValue(BehaviorsProperty);
        }

        public static void SetBehaviors(DependencyObject obj, BehaviorList value)
        {
            obj.SetValue(BehaviorsProperty, value);
        }

        public static TriggerList GetTriggers(DependencyObject obj)
        {
            return (TriggerList)obj.GetValue(TriggersProperty);
        }

        public static void SetTriggers(DependencyObject obj, TriggerList value)
        {
            obj.SetValue(TriggersProperty, value);
        }

        /// <summary>
        /// The items are copied into the element's real Interaction collection. Setting null adds
        /// nothing, and setting the property again adds items on top of the old ones instead of
        /// replacing them.
        /// </summary>
        private static void OnBehaviorsPropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            BehaviorList b = e.NewValue as BehaviorList;
            if (b == null)
                return;
            // Adding a behavior to this collection attaches it to obj.
            BehaviorCollection bc = Interaction.GetBehaviors(obj);
            foreach (Behavior behavior in b)
            {
                bc.Add(behavior);
            }
        }

        /// <summary>
        /// Same copy rule as for behaviors: null adds nothing, and items accumulate across repeated sets.
        /// </summary>
        private static void OnTriggersPropertyChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            TriggerList tl = e.NewValue as TriggerList;
            if (tl == null)
                return;
            // Triggers are attached to obj the same way, through its Interaction trigger
            // collection.
            TriggerCollection tc = Interaction.GetTriggers(obj);
            foreach (TriggerBase trigger in tl)
            {
                tc.Add(trigger);
            }
        }
    }
}
