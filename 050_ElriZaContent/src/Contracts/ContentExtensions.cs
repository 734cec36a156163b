namespace ElriZa.Content.Extensions
{
}
