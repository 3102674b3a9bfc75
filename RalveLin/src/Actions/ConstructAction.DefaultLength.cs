namespace RalveLin.Actions
{
    public abstract partial class ConstructAction
    {
        /// <summary>
        /// A length remembered between runs of an action (the last value given).
        /// </summary>
        public class DefaultLength
        {
            /// <summary>Start values that depend on the size of the active view (0 until a view gives the size or the user a value).</summary>
            public enum StartValue
            {
                Zero,
                ViewWidth4,
                ViewWidth8,
                ViewWidth40
            }

            public DefaultLength()
            {
            }

            public DefaultLength(StartValue startValue)
            {
                Start = startValue;
                Length = 0.0;
            }

            public StartValue Start { get; }

            public DefaultLength(double startValue)
            {
                Length = startValue;
            }
            public double Length { get; set; }

            public static implicit operator double(DefaultLength defaultLength)
            {
                return defaultLength.Length;
            }
        }
    }
}
