using System;
using ElriZa.Services.Jobs;
using Xunit;

namespace ElriZa.Robin.Tests
{
    /// <summary>
    /// Relative js paths select a child table row of a parent table in the fields pane.
    /// </summary>
    public class RelativeJsPathParserTests
    {
        [Fact]
        public void A_child_table_path_gives_the_parent_file_order_one_based_and_the_child_index_as_is()
        {
            const string path = "x.matterList[0].personList[2].name";
            Assert.True(RelativeJsPathParser.IsRelative(path));

            var parser = new RelativeJsPathParser(path);

            Assert.Equal("matter", parser.JsName1);
            Assert.Equal(1, parser.FileOrder);
            Assert.Equal("person", parser.JsName2);
            Assert.Equal(2, parser.ChildIndex);
            Assert.Equal("name", parser.PropertyName);
        }

        [Theory]
        [InlineData(null)]
        [InlineData("matter.client.name")]
        [InlineData("x.matterList[0].personList[0].name")]
        public void Paths_without_a_second_index_or_on_the_first_person_are_not_relative(string path)
        {
            Assert.False(RelativeJsPathParser.IsRelative(path));
        }

        [Fact]
        public void A_segment_without_a_list_index_cannot_be_parsed()
        {
            Assert.ThrowsAny<Exception>(() => new RelativeJsPathParser("x.matter.person.name"));
        }
    }
}
