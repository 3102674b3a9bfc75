using System;
using System.Reflection;

namespace RalveLin
{
    /// <summary>
    /// One step of the undo system: either an action that undoes the change (and records its own
    /// reverse step), or a member of an object that is called (method) or set (property) with the
    /// given arguments to restore the old state.
    /// </summary>
    public class ReversibleChange
    {
        private readonly Action undo;
        private readonly object target;
        private readonly string memberName;
        private readonly object[] arguments;

        public ReversibleChange(Action undo)
        {
            this.undo = undo ?? throw new ArgumentNullException(nameof(undo));
        }

        /// <summary>
        /// A change undone by calling the function (its result is not used).
        /// </summary>
        public ReversibleChange(Func<bool> undo)
        {
            if (undo == null) throw new ArgumentNullException(nameof(undo));
            this.undo = () => undo();
        }

        public ReversibleChange(object target, string memberName, params object[] arguments)
        {
            this.target = target ?? throw new ArgumentNullException(nameof(target));
            this.memberName = memberName ?? throw new ArgumentNullException(nameof(memberName));
            this.arguments = arguments ?? new object[0];
        }

        /// <summary>
        /// Restores the state before the change.
        /// </summary>
        public void Undo()
        {
            if (undo != null)
            {
                undo();
                return;
            }
            const BindingFlags flags = BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic;
            Type type = target as Type ?? target.GetType();
            object instance = target is Type ? null : target;
            PropertyInfo property = type.GetProperty(memberName, flags);
            if (property != null && property.CanWrite && arguments.Length == 1)
            {
                property.SetValue(instance, arguments[0], null);
                return;
            }
            MethodInfo method = null;
            foreach (MethodInfo candidate in type.GetMethods(flags))
            {
                if (candidate.Name == memberName && Accepts(candidate.GetParameters()))
                {
                    method = candidate;
                    break;
                }
            }
            if (method == null) throw new InvalidOperationException("ReversibleChange: no member " + memberName + " on " + type.Name);
            method.Invoke(instance, arguments);
        }

        private bool Accepts(ParameterInfo[] parameters)
        {
            if (parameters.Length != arguments.Length) return false;
            for (int i = 0; i < parameters.Length; ++i)
            {
                if (arguments[i] == null)
                {
                    if (parameters[i].ParameterType.IsValueType && Nullable.GetUnderlyingType(parameters[i].ParameterType) == null) return false;
                }
                else if (!parameters[i].ParameterType.IsInstanceOfType(arguments[i])) return false;
            }
            return true;
        }
    }
}
