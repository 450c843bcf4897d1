/*
 * Tests KSliderControl by driving it in code and reading its private child controls by reflection
 * to see what it shows. The tests cover how setting the value in code differs from the user moving
 * the track bar, how range labels refresh, and how the delay is checked.
 */
using System;
using System.Reflection;
using System.Windows.Forms;
using BralaVio;
using Xunit;

namespace CSharpTests
{
    public class BralaVioTests
    {
        /// <summary>
        /// Reads a private instance field by name; if the field is renamed, GetField gives null and
        /// the test fails with a NullReferenceException.
        /// </summary>
        static T Field<T>(KSliderControl slider, string name) => (T)typeof(KSliderControl).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(slider);

        [Fact]
        public void UserScrollShowsTheValueAndRaisesTheEvent()
        {
            using (var slider = new KSliderControl { MaximumValue = 50 })
            {
                int raised = 0;
                slider.ControlValueChanged += (s, e) => raised++;
                // Setting the value in code raises no ControlValueChanged; only the scroll path
                // below counts.
                slider.SetCurrentValue(20);
                Assert.Equal(0, raised);
                var trackBar = Field<TrackBar>(slider, "_trackBar");
                trackBar.Value = 30;
                // The track bar raises Scroll for the user's keys and mouse.
                typeof(TrackBar).GetMethod("OnScroll", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(trackBar, new object[] { EventArgs.Empty });
                Assert.Equal(1, raised);
                Assert.Equal(30, slider.CurrentValue);
                Assert.Equal("30", Field<Label>(slider, "_dynamicValueLabel").Text);
                // A user scroll also starts the delay timer, as well as updating the label and
                // value.
                Assert.True(Field<Timer>(slider, "_delayTimer").Enabled);
            }
        }

        [Fact]
        public void RangeLabelsFollowTheRangeOnRefresh()
        {
            using (var slider = new KSliderControl())
            {
                slider.MinimimumValue = 10;
                slider.MaximumValue = 90;
                slider.Refresh();
                Assert.Equal("10", Field<Label>(slider, "_minValueLabel").Text);
                Assert.Equal("90", Field<Label>(slider, "_maxValueLabel").Text);
                // 95 lies above the maximum of 90 set just before.
                Assert.ThrowsAny<ArgumentException>(() => slider.SetCurrentValue(95));
            }
        }

        [Fact]
        public void DelayMustBePositive()
        {
            using (var slider = new KSliderControl())
            {
                Assert.Throws<ArgumentException>(() => slider.SetDelaySeconds(0));
                slider.SetDelaySeconds(3);
                // The delay is given in seconds and lands on the timer in milliseconds: 3 becomes
                // 3000.
                Assert.Equal(3000, Field<Timer>(slider, "_delayTimer").Interval);
            }
        }
    }
}
