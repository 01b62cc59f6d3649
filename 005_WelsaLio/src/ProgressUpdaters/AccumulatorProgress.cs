/*
 * Turns incremental reports into running totals by adding each value to a sum and forwarding the
 * new sum; for example, reports of 5 then 3 forward 5 then 8.
 */
namespace WelsaLio.ProgressUpdaters;

public sealed class AccumulatorProgress : IProgress<long>
{
    private readonly IProgress<long> nextStage;
    private long accumulator;

    public AccumulatorProgress(
        IProgress<long> nextStage)
    {
        this.nextStage = nextStage ?? throw new ArgumentNullException("nextStage");
    }


    public void Report(long value)
    {
        accumulator += value;

        nextStage.Report(accumulator);
    }
}
