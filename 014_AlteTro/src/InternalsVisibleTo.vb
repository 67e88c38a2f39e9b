' The part's tests (tests/014_AlteTro.Tests) reach its Friend classes (clsTextEncodingDetector).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("014_AlteTro.Tests")>
