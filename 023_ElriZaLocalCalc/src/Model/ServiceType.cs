namespace ElriZa.LocalCalc.Model
{
    public enum ServiceType
    {
        NamedPipe,
        HttpServer,
        FileBased
    }
}
