/*
 * Holds four integer edges, Top, Left, Bottom and Right, each zero by default.
 */
namespace ElriZa.Services.Contracts.Models
{
    public class RenmeNiaWindow
    {
        public int Top { get; set; }

        public int Left { get; set; }

        public int Bottom { get; set; }

        public int Right { get; set; }
    }
}
