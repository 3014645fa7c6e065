[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("CloudStorage.Tests")]
