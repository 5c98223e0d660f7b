using System.Resources;
using System.Runtime.CompilerServices;

// No assembly attribute here may come from a WPF assembly: the tests load this assembly under
// Mono, which has none. Themes/Generic.xaml is merged into the application's resources instead of
// being named by ThemeInfo.

// wpf/Strings.resx is the en-US table.
[assembly: NeutralResourcesLanguage("en-US")]
[assembly: InternalsVisibleTo("UIACore.Tests")]
