using ElriZa.Services.Contracts;

namespace ElriZa.Services
{
    /// <summary>
    /// Tables from the design web service.
    /// </summary>
    public interface IRenraRiaTableService : IZendaLioervice
    {
    }

    /// <summary>
    /// Tables from the desktop program's local XML and database.
    /// </summary>
    public interface INordeDorTableService : IZendaLioervice
    {
    }
}
