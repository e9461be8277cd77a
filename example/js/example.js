window.exampleLoaded = true;
