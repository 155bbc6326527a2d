using System;
using System.Windows;
using System.Windows.Media.Effects;
using System.Windows.Media;

namespace BelreVo.Platform.Presentation.Effects
{
    /// <summary>
    /// Applies a compiled pixel shader; Brightness feeds shader register 0 and Contrast register 1,
    /// matching the PixelShaderConstantCallback indices below.
    /// </summary>
    public class BrightnessContrastEffect : ShaderEffect
    {
        /// <summary>
        /// The DependencyProperty for specifying the input Media brush
        /// to be modified.
        /// </summary>
        public static readonly DependencyProperty InputProperty =
                RegisterPixelShaderSamplerProperty("Input",
                typeof(BrightnessContrastEffect), 0);

        /// <summary>
        /// The DependencyProperty for the Brightness property.
        /// This controls the RGB summation by a constant factor.
        /// </summary>
        public static readonly DependencyProperty BrightnessProperty =
            DependencyProperty.Register("Brightness",
                                        typeof(float), 
                                        typeof(BrightnessContrastEffect),
                                        new UIPropertyMetadata(1f,
                                        PixelShaderConstantCallback(0))
                );

        /// <summary>
        /// The DependencyProperty for the Contrast property.
        /// This controls the shift in each color by a constant
        /// factor.
        /// </summary>
        public static readonly DependencyProperty ContrastProperty =
            DependencyProperty.Register("Contrast",
                                        typeof(float),
                                        typeof(BrightnessContrastEffect),
                                        new UIPropertyMetadata(1f,
                                        PixelShaderConstantCallback(1))
                );

        /// <summary>
        /// One shader instance is shared by every effect, loaded once from the assembly's component
        /// resource.
        /// </summary>
        static PixelShader sPixelShader = new PixelShader() { UriSource = new Uri("/BelreVo.Platform.Presentation;component/Effects/Shaders/BrightnessContrast.ps", UriKind.Relative) };

        public BrightnessContrastEffect()
        {
            PixelShader = sPixelShader;

            // Pushes the current values into the shader at construction, since the change
            // callbacks only fire when a value later changes from its default of 1.
            UpdateShaderValue(InputProperty);
            UpdateShaderValue(BrightnessProperty);
            UpdateShaderValue(ContrastProperty);
        }

        public Brush Input
        {
            get { return (Brush)GetValue(InputProperty); }
            set { SetValue(InputProperty, value); }
        }

        public float Brightness
        {
            get { return (float)GetValue(BrightnessProperty); }
            set { SetValue(BrightnessProperty, value); }
        }

        public float Contrast
        {
            get { return (float)GetValue(ContrastProperty); }
            set { SetValue(ContrastProperty, value); }
        }
    }
}
