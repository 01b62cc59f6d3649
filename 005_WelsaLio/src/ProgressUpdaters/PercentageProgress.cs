/*
 * Converts an absolute count into a fraction of a fixed total before forwarding; 250 out of 1000
 * is reported as 0.25, not 25.
 */
namespace WelsaLio.ProgressUpdaters;

public sealed class PercentageProgress : IProgress<long>
{
    private readonly IProgress<float>? nextStage;
    private long total;

    public PercentageProgress(
        IProgress<float> nextStage,
        long total)
    {
        this.nextStage = nextStage ?? throw new ArgumentNullException("nextStage");
        this.total     = total;
    }


    public void Report(long value)
    {
        float percent = (float)value / total;
        nextStage.Report(percent);
    }
}
