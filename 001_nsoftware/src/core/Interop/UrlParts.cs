namespace nsoftware.core.Interop {
/// <summary>
/// A plain field holder. Its strings start as null and Number as zero.
/// </summary>
internal class UrlParts {
	internal string FirstPart;
	internal string SecondPart;
	internal int Number;
	internal string ThirdPart;
	internal string FourthPart;
} // end of file
}
