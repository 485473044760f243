namespace FileTransferDll
{
    /// <summary>
    /// Which way a FileTransferServer.Server moves a file: SEND (also called Put) sends its FileName
    /// to each client that connects; RECV (also called FileRecv) saves what each client sends into
    /// its RecvFolder.
    /// </summary>
    public enum FileDirection
    {
        SEND,
        RECV,
        Put = SEND,
        FileRecv = RECV
    }
}
