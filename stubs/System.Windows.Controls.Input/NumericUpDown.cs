// Stand-in for NumericUpDown (assembly System.Windows.Controls.Input), an outside control no
// registry serves: a text box showing Value, edited as text or stepped by Interval with the
// Up/Down keys, kept between Minimum and Maximum.
using System.Globalization;
using System.Windows.Input;

namespace System.Windows.Controls
{
    /// <summary>
    /// Only the Up and Down keys step the value; unlike the toolkit control, this stub draws no
    /// spin buttons.
    /// </summary>
    public class NumericUpDown : TextBox
    {
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register(
            "Value", typeof(double), typeof(NumericUpDown),
            new FrameworkPropertyMetadata(0d, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                (d, e) => ((NumericUpDown)d).ShowValue(),
                (d, v) => Math.Max(((NumericUpDown)d).Minimum, Math.Min(((NumericUpDown)d).Maximum, (double)v))));

        public NumericUpDown()
        {
            ShowValue();
        }

        public double Value
        {
            get { return (double)GetValue(ValueProperty); }
            set { SetValue(ValueProperty, value); }
        }

        /// <summary>
        /// A plain property, so it takes no binding, unlike the toolkit's dependency property.
        /// </summary>
        public double Minimum { get; set; } = 0;

        public double Maximum { get; set; } = 100;

        public double Interval { get; set; } = 1;

        private void ShowValue()
        {
            double shown;
            if (!double.TryParse(Text, NumberStyles.Float, CultureInfo.CurrentCulture, out shown) || shown != Value)
                Text = Value.ToString(CultureInfo.CurrentCulture);
        }

        protected override void OnTextChanged(TextChangedEventArgs e)
        {
            base.OnTextChanged(e);
            double value;
            if (double.TryParse(Text, NumberStyles.Float, CultureInfo.CurrentCulture, out value) && value != Value)
                Value = value;
        }

        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            base.OnPreviewKeyDown(e);
            if (e.Key == Key.Up) { Value += Interval; e.Handled = true; }
            else if (e.Key == Key.Down) { Value -= Interval; e.Handled = true; }
        }
    }
}
