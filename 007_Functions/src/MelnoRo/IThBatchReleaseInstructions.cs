namespace MelnoRo
{
    /// <summary>Release instructions of a batch as handed to scripts (oDralanexReleaseInstructions); implemented by ThBatchReleaseInstructions.</summary>
    public interface IThBatchReleaseInstructions
    {
    }
}
