namespace cyrevan.UIAStudio.Recorder.Support
{
    /// <summary>
    /// One script file a flow item refers to, in the list FlowItem.FileReferences. Nothing in the
    /// Bot fills that list; the item's own FileReference and Ref* properties are what it runs.
    /// </summary>
    public class FileReferenceData
    {
    }
}
