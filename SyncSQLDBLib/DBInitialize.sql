/* Rows every new database starts with: the Low, Normal and High priorities, with Normal the default, and the counter that numbers priorities. */
INSERT INTO [PriorityDefinitions] ([PriorityId], [PriorityName], [MaxNetLoad], [EventDelay], [TaskPriority], [NumThreads], [UseQOS], [DelayVariation], [Latency], [MaxSduSize], [MinPolicedSize], [PeakBandwidth], [ServiceType], [TokenBucketSize], [TokenRate], [AlterDate], [AlterUser], [Flags], [MaxBlockSize]) VALUES (1, 'Low', 50, 180, 0, 0, 0, -1, -1, 0, -1, 0, 2, 8192, 1310720, GETUTCDATE(), 'System', 0, 0)
GO
INSERT INTO [PriorityDefinitions] ([PriorityId], [PriorityName], [MaxNetLoad], [EventDelay], [TaskPriority], [NumThreads], [UseQOS], [DelayVariation], [Latency], [MaxSduSize], [MinPolicedSize], [PeakBandwidth], [ServiceType], [TokenBucketSize], [TokenRate], [AlterDate], [AlterUser], [Flags], [MaxBlockSize]) VALUES (2, 'Normal', 100, 5, 2, 0, 0, -1, -1, 0, -1, 0, 2, 8192, 1310720, GETUTCDATE(), 'System', 0, 0)
GO
INSERT INTO [PriorityDefinitions] ([PriorityId], [PriorityName], [MaxNetLoad], [EventDelay], [TaskPriority], [NumThreads], [UseQOS], [DelayVariation], [Latency], [MaxSduSize], [MinPolicedSize], [PeakBandwidth], [ServiceType], [TokenBucketSize], [TokenRate], [AlterDate], [AlterUser], [Flags], [MaxBlockSize]) VALUES (3, 'High', 100, 5, 3, 0, 0, -1, -1, 0, -1, 0, 2, 8192, 1310720, GETUTCDATE(), 'System', 0, 0)
GO
INSERT INTO [MELRADEX_Control] ([ItemName], [ItemDescription], [IntegerValue], [Integer2Value], [FloatValue], [CurrencyValue], [DateValue], [StringValue], [AlterDate], [AlterUser]) VALUES ('PriorityId', '', 3, 0, 0, 0, '19000101', '', GETUTCDATE(), 'System')
GO
INSERT INTO [MELRADEX_Control] ([ItemName], [ItemDescription], [IntegerValue], [Integer2Value], [FloatValue], [CurrencyValue], [DateValue], [StringValue], [AlterDate], [AlterUser]) VALUES ('DefaultPriorityId', '', 2, 0, 0, 0, '19000101', '', GETUTCDATE(), 'System')
GO
/* The names the worker's log and preview deletes give these tables. */
CREATE SYNONYM [JobLogs] FOR [JobLog]
GO
CREATE SYNONYM [Previews] FOR [Preview]
GO
