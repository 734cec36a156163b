namespace ElriZa.Robin.Fields
{
    using ElriZa.Services.Contracts.Enums;

    public interface IContext
    {
        bool ContentDevelopmentEnabled { get; set; }

        InsertFieldsMode Mode { get; set; }
    }
}
