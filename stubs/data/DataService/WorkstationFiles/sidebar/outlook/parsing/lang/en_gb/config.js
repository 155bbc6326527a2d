{
  "WordSets": {
    "commonWords": ["a", "an", "and", "at", "by", "for", "from", "i", "in", "is", "it", "met", "of", "on", "our", "the", "to", "today", "we", "with", "dear", "hi", "thanks", "regards", "please", "call", "meeting"]
  }
}
