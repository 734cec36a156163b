using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using ElriZa.Services.SuperDiary;
using Xunit;

namespace ElriZa.Services.Tests
{
    [Collection("host")]
    public class DiaryTests
    {
        [Fact]
        public void A_task_saved_to_the_diary_is_given_its_own_id()
        {
            var diary = ServiceLocator.Resolve<ISuperDiaryAPIService>();
            var url = ServiceLocator.Resolve<IDnsConfigService>().SuperDiaryApi;

            var first = diary.CreateTask(url, new SuperDiaryTaskRequest { Subject = "Call the vendor", MatterId = "M1", MatterNo = "2024/001" }, "token");
            var second = diary.CreateTask(url, new SuperDiaryTaskRequest { Subject = "Book settlement", MatterId = "M1", MatterNo = "2024/001" }, "token");

            Assert.NotEqual(0, first.Id);
            Assert.NotEqual(first.Id, second.Id);
            Assert.Empty(first.FailedAttachments);
        }
    }
}
