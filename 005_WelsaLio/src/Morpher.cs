/*
 * Applies a caller's function to an int or float field atomically with a compare-and-swap retry
 * loop, and returns the side result the function produced for the value that was finally stored.
 */
namespace WelsaLio;

public static class Morpher
{
    /// <summary>
    /// The function receives the current value, returns the value to store, and passes out a
    /// separate result; it runs again whenever another thread changes the field first, and only the
    /// last run's out value is returned.
    /// </summary>
    public delegate TField MorpherFunc<TField, TArgument, TResult>(TField startValue, TArgument argument, out TResult morphResult);
    public delegate int MorpherFunc<TResult>(int startValue, out TResult morphResult);
    
    private static MorpherFunc<int, int, int> IncrementModMorpher = IncrementModMorph;
    private static int IncrementModMorph(int mInt, int arg, out int mRes)
    {
        // Wraps around: with arg 3 the values go 0, 1, 2, 0, and the stored value and the result
        // are the same.
        return mRes = (mInt + 1) % arg;
    }
    
    public static int IncrementMod(ref int target, int mod)
    {
        return Morph(ref target, mod, IncrementModMorpher);
    }
    
    public static TResult Morph<TResult, TArgument>(ref int target, TArgument argument, MorpherFunc<int, TArgument, TResult> morpher)
    {
        TResult result;
        int current = target;
        int prevCached;
        do
        {
            prevCached = current;
            var newValue = morpher(prevCached, argument, out result);
            // CompareExchange stores newValue only if target still equals prevCached, and it
            // always returns the value target held; any other value means another thread changed
            // it, so the loop retries from that fresh value.
            current = Interlocked.CompareExchange(ref target, newValue, prevCached);
        } while (prevCached != current);
        return result;
    }
     
    public static TResult Morph<TResult, TArgument>(ref float target, TArgument argument, MorpherFunc<float, TArgument, TResult> morpher)
    {
        TResult result;
        float current = target;
        float prevCached;
        do
        {
            prevCached = current;
            var newValue = morpher(prevCached, argument, out result);
            current = Interlocked.CompareExchange(ref target, newValue, prevCached);
        } while (prevCached != current);
        return result;
    }
        
    /// <summary>
    /// Same loop for functions that take no extra argument.
    /// </summary>
    public static TResult Morph<TResult>(ref int target, MorpherFunc<TResult> morpher)
    {
        TResult result;
        int current = target;
        int prevCached;
        do
        {
            prevCached = current;
            var newValue = morpher(prevCached, out result);
            current = Interlocked.CompareExchange(ref target, newValue, prevCached);
        } while (prevCached != current);
        return result;
    }
}
