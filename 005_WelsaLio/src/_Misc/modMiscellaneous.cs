namespace WelsaLio._Misc
{
    [Microsoft.VisualBasic.CompilerServices.StandardModule]
    public static class modMiscellaneous
    {
        /// <summary>
        /// The highest value of the enumeration, as an integer (-1 when it has none).
        /// </summary>
        public static int _Enum_GetMax(Type EnumType)
        {
            int max = -1;
            foreach (object value in Enum.GetValues(EnumType))
                max = Math.Max(max, Convert.ToInt32(value));
            return max;
        }

        /// <summary>
        /// Value as a whole percentage of Total; 0 when Total is 0.
        /// </summary>
        public static int _Percentage_Calculate(long Value, long Total)
        {
            if (Total == 0)
                return 0;
            return (int)(Value * 100 / Total);
        }
    }
}
