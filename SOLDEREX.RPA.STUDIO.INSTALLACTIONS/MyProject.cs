namespace SOLDEREX.RPA.STUDIO.INSTALLACTIONS.My
{
    /// <summary>
    /// The C# view of a VB project's My namespace: the computer's file system and other devices.
    /// </summary>
    internal static class MyProject
    {
        internal static Microsoft.VisualBasic.Devices.Computer Computer { get; } = new Microsoft.VisualBasic.Devices.Computer();
    }
}
